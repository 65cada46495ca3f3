' Lists the document's pages in lvwPagine, where each item's Tag holds the file name of one page
' image, and drives the attached frmDocumento. A click or a typed page number selects an item and
' passes its file to the document form through NomeFile and ApriImmagine. It then refreshes the
' page-navigation controls on that form's command bar. The frmDocumento property must be set
' first, since every path uses it. FileArray turns a print range into the page files to print.
Imports VelviDor.CommandBar
Imports System.Drawing.Printing
Imports VB = Microsoft.VisualBasic


Public Class frmMiniature

#Region " Dichiarazioni "

#End Region

#Region " Inizializzazione "

''' <summary>
''' Document form that receives the selected page and owns the command bar updated here; it stays
''' Nothing until the property is assigned.
''' </summary>
Private mfrmDocumento As frmDocumento
Public Sub New()

	' Chiamata richiesta da Progettazione Windows Form.
	InitializeComponent()

End Sub

#End Region

#Region " Proprietà "

Public Property frmDocumento() As frmDocumento
	Get
		Return Me.mfrmDocumento
	End Get
	Set(ByVal Value As frmDocumento)
		Me.mfrmDocumento = Value
	End Set
End Property
#End Region

#Region " Eventi pubblici "

Public Sub MostraPagina()
	' With no selection the call does nothing, leaving the document and command bar as they were.
	If Not lvwPagine.SelectedItem Is Nothing Then
		Me.mfrmDocumento.NomeFile = lvwPagine.SelectedItem.Tag.ToString
		Me.mfrmDocumento.ApriImmagine()
		Me.AggiornaPaginaCorrente()
	End If
End Sub

Public Sub AggiornaPaginaCorrente()
	' Calls from another thread are queued onto the UI thread with BeginInvoke and return at once;
	' the update runs later there.
	If Me.InvokeRequired = True Then
		Me.BeginInvoke(DirectCast(Sub() AggiornaPaginaCorrente(), VoidAction))
	Else
		If Not lvwPagine.SelectedItem Is Nothing Then
			Dim Testo As String = pDsLocalize.GetDescription("str_PaginaDi", lvwPagine.SelectedItem.Index.ToString, lvwPagine.ListItems.Count.ToString)
			Dim Dimensione As Integer = Testo.Length

			With Me.mfrmDocumento.xcbMain
				With .FindControl(XtremeCommandBars.XTPControlType.xtpControlEdit, modCommandBar.enmToolsID.tid_Pagina_Corrente, False, True)
					' Width is seven units per character with a ten-character floor: a
					' 14-character caption gives 98, and a 6-character one is widened to 70.
					If Dimensione < 10 Then Dimensione = 10
					.Text = Testo
					.Width = Dimensione * 7
				End With
				' Item indices start at 1, so on page 3 of 5 all four arrows are enabled, while on
				' page 1 of 1 all four are disabled.
				.FindControl(XtremeCommandBars.XTPControlType.xtpControlButton, modCommandBar.enmToolsID.tid_Pagina_Prima, False, True).Enabled = (lvwPagine.SelectedItem.Index > 1)
				.FindControl(XtremeCommandBars.XTPControlType.xtpControlButton, modCommandBar.enmToolsID.tid_Pagina_Precedente, False, True).Enabled = (lvwPagine.SelectedItem.Index > 1)
				.FindControl(XtremeCommandBars.XTPControlType.xtpControlEdit, modCommandBar.enmToolsID.tid_Pagina_Corrente, False, True).Enabled = True
				.FindControl(XtremeCommandBars.XTPControlType.xtpControlButton, modCommandBar.enmToolsID.tid_Pagina_Successiva, False, True).Enabled = (lvwPagine.SelectedItem.Index < lvwPagine.ListItems.Count)
				.FindControl(XtremeCommandBars.XTPControlType.xtpControlButton, modCommandBar.enmToolsID.tid_Pagina_Ultima, False, True).Enabled = (lvwPagine.SelectedItem.Index < lvwPagine.ListItems.Count)
			End With
		Else
			With Me.mfrmDocumento.xcbMain
				.FindControl(XtremeCommandBars.XTPControlType.xtpControlButton, modCommandBar.enmToolsID.tid_Pagina_Prima, False, True).Enabled = False
				.FindControl(XtremeCommandBars.XTPControlType.xtpControlButton, modCommandBar.enmToolsID.tid_Pagina_Precedente, False, True).Enabled = False
				.FindControl(XtremeCommandBars.XTPControlType.xtpControlEdit, modCommandBar.enmToolsID.tid_Pagina_Corrente, False, True).Enabled = False
				.FindControl(XtremeCommandBars.XTPControlType.xtpControlButton, modCommandBar.enmToolsID.tid_Pagina_Successiva, False, True).Enabled = False
				.FindControl(XtremeCommandBars.XTPControlType.xtpControlButton, modCommandBar.enmToolsID.tid_Pagina_Ultima, False, True).Enabled = False
			End With
		End If
	End If
End Sub

Public Sub RecuperaPaginaDaTesto(ByVal strTesto As String)
	Dim Pagina As Integer = 0
	Try
		' Non-numeric text leaves Pagina at 0: the conversion error stops here, nothing is
		' selected and the page box shows the current page again.
		Pagina = CType(strTesto, Integer)
	Catch
	Finally
		' Only numbers from 1 to the page count select a page; with 5 pages, "7" selects nothing
		' and the box is just reset.
		If Pagina > 0 AndAlso Pagina <= lvwPagine.ListItems.Count Then
			lvwPagine.ListItems(Pagina).Selected = True
			Me.MostraPagina()
		End If
		Me.AggiornaPaginaCorrente()
	End Try
End Sub

#End Region

#Region " Eventi xtreme "

Private Sub lvwPagine_ItemClick(ByVal sender As Object, ByVal e As AxXtremeSuiteControls._DListViewEvents_ItemClickEvent) Handles lvwPagine.ItemClick
	Me.MostraPagina()
End Sub

#End Region

#Region " Eventi privati "

#End Region

#Region " Funzioni private "

#End Region

#Region " Funzioni pubbliche "

Public Function FileArray(ByVal PrinterSettings As Printing.PrinterSettings) As String()
	' A missing PrinterSettings is treated like AllPages and returns every page file, ordered by
	' item index.
	If PrinterSettings Is Nothing OrElse PrinterSettings.PrintRange = Printing.PrintRange.AllPages Then
		Dim Result(lvwPagine.ListItems.Count - 1) As String
		Dim item As XtremeSuiteControls.ListViewItem

		For Each item In lvwPagine.ListItems
			Result(item.Index - 1) = item.Tag.ToString
		Next item
		Return Result
	ElseIf PrinterSettings.PrintRange = Printing.PrintRange.CurrentPage Then
		' The current page is the file the document form holds in NomeFile.
		Return New String() {Me.mfrmDocumento.NomeFile}
	Else
		With PrinterSettings
			' The range is inclusive: FromPage 2 and ToPage 4 give an array of three, filled from
			' items 2, 3 and 4.
			Dim Result(.ToPage - .FromPage) As String
			Dim i As Integer
			For i = .FromPage To .ToPage
				Result(i - .FromPage) = lvwPagine.ListItems(i).Tag.ToString
			Next i
			Return Result
		End With
	End If
End Function


#End Region

#Region " Funzioni Xtreme "

#End Region

#Region " Nested Class "

#End Region

End Class

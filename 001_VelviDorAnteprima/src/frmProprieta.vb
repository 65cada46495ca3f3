' An empty form with no behaviour beyond its designer-built controls.
Imports VelviDor.CommandBar
Imports System.Drawing.Printing


Public Class frmProprieta

#Region " Dichiarazioni "

#End Region

#Region " Inizializzazione "

''' <summary>
''' InitializeComponent creates the designer-defined controls, so it must run before the form is
''' used.
''' </summary>
Public Sub New()

	' Chiamata richiesta da Progettazione Windows Form.
	InitializeComponent()

End Sub

#End Region

#Region " Eventi pubblici "

#End Region

#Region " Eventi xtreme "

#End Region

#Region " Eventi privati "

#End Region

#Region " Funzioni private "

#End Region

#Region " Funzioni pubbliche "

#End Region

#Region " Funzioni Xtreme "

#End Region

#Region " Nested Class "

#End Region

End Class

/*
 * Checks a localisation helper that maps enum member names or plain keys to Italian texts. The
 * tests cover lookups by enum value and by name, description and hint texts, formatting with
 * arguments, the key coming back when no text exists, labelling real WinForms controls by their
 * Name, and the reverse lookup from a text to an enum member.
 */
using System.Windows.Forms;
using FenroDor.Localize;
using Xunit;

public class DsLocalizeTests
{
    /// <summary>
    /// Only the member names act as keys here; voce_Senza_Testo is expected to have no text at all.
    /// </summary>
    private enum enmProva { tid_Zoom_In, tid_Modifica_Testo, sbmid_Pronto, voce_Senza_Testo }

    private readonly DsLocalize _loc = new DsLocalize();

    [Fact]
    public void Lookups_ByEnumAndString_WithFallbacks()
    {
        // For tid_Zoom_In the description and the hint are expected to equal the short string,
        // while tid_Modifica_Testo has three different texts.
        Assert.Equal("Zoom avanti", _loc.GetString(enmProva.tid_Zoom_In));
        Assert.Equal("Zoom avanti", _loc.GetDescription(enmProva.tid_Zoom_In));
        Assert.Equal("Zoom avanti", _loc.GetHint(enmProva.tid_Zoom_In));
        Assert.Equal("Testo", _loc.GetString("tid_Modifica_Testo"));
        Assert.Equal("Testo dell'oggetto selezionato", _loc.GetDescription(enmProva.tid_Modifica_Testo));
        Assert.Equal("Fare clic su un testo della pagina per selezionarlo", _loc.GetHint(enmProva.tid_Modifica_Testo));
        Assert.Equal("Il file non è un file valido.", _loc.GetDescription(DsLocalize.DsLocalizeCommonError.emxID_NotVldFile));
    }

    [Fact]
    public void GetDescription_FormatsArguments()
    {
        Assert.Equal("Pagina 2 di 7", _loc.GetDescription("str_PaginaDi", "2", "7"));
        // With no arguments the placeholders are expected to stay as they are.
        Assert.Equal("Pagina {0} di {1}", _loc.GetDescription("str_PaginaDi"));
    }

    [Fact]
    public void MissingKey_GivesTheKey()
    {
        Assert.Equal("voce_Senza_Testo", _loc.GetString(enmProva.voce_Senza_Testo));
        Assert.Equal("voce_Senza_Testo", _loc.GetDescription(enmProva.voce_Senza_Testo));
        Assert.Equal("nessuna", _loc.GetHint("nessuna"));
        // A key with no text is still used as a format string, so "nessuna {0}" with 3 gives
        // "nessuna 3".
        Assert.Equal("nessuna 3", _loc.GetDescription("nessuna {0}", 3));
    }

    [Fact]
    public void SetUI_AndSetButton_OnRealControls()
    {
        var label = new Label { Name = "lbl_DimensionePagina" };
        var check = new CheckBox { Name = "chk_MantieniProporzioni" };
        var button = new Button { Name = "btnAnnulla" };
        // The text is chosen by the control's Name, so the names must match keys.
        _loc.SetUI(label);
        _loc.SetUI(check);
        _loc.SetButton(button, DsLocalize.DsLocalizeCommonButton.hdcb_Annulla);
        Assert.Equal("Dimensione pagina", label.Text);
        Assert.Equal("Mantieni le proporzioni", check.Text);
        Assert.Equal("Annulla", button.Text);
    }

    [Fact]
    public void GetEnumValue_BackFromGetString()
    {
        // This is a round trip, so the localized text of a member maps back to that member; a text
        // with no match gives null.
        Assert.Equal(DsLocalize.DsLocalizeZoomModalita.zmAdjutsWidth,
            _loc.GetEnumValue(_loc.GetString(DsLocalize.DsLocalizeZoomModalita.zmAdjutsWidth), typeof(DsLocalize.DsLocalizeZoomModalita)));
        Assert.Equal(enmProva.sbmid_Pronto, _loc.GetEnumValue("Pronto", typeof(enmProva)));
        Assert.Null(_loc.GetEnumValue("Nessuno", typeof(enmProva)));
    }
}

Option Strict On
Option Explicit On

Partial Public Class Set_SQLServer

    '''<summary>
    '''form1-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Modifizieren verschieben Sie die Felddeklaration aus der Designerdatei in die Code-Behind-Datei.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''lblKopfzeile-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Modifizieren verschieben Sie die Felddeklaration aus der Designerdatei in die Code-Behind-Datei.
    '''</remarks>
    Protected WithEvents lblKopfzeile As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''SQLServer_ListBox-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Modifizieren verschieben Sie die Felddeklaration aus der Designerdatei in die Code-Behind-Datei.
    '''</remarks>
    Protected WithEvents SQLServer_ListBox As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''SQLServer_TB-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Modifizieren verschieben Sie die Felddeklaration aus der Designerdatei in die Code-Behind-Datei.
    '''</remarks>
    Protected WithEvents SQLServer_TB As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''WinAuth_CB-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Modifizieren verschieben Sie die Felddeklaration aus der Designerdatei in die Code-Behind-Datei.
    '''</remarks>
    Protected WithEvents WinAuth_CB As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''SQLServerAuth_CB-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Modifizieren verschieben Sie die Felddeklaration aus der Designerdatei in die Code-Behind-Datei.
    '''</remarks>
    Protected WithEvents SQLServerAuth_CB As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''SQLUser_TB-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Modifizieren verschieben Sie die Felddeklaration aus der Designerdatei in die Code-Behind-Datei.
    '''</remarks>
    Protected WithEvents SQLUser_TB As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''SQLPwd_TB-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Modifizieren verschieben Sie die Felddeklaration aus der Designerdatei in die Code-Behind-Datei.
    '''</remarks>
    Protected WithEvents SQLPwd_TB As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TestSQL_Btn-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Modifizieren verschieben Sie die Felddeklaration aus der Designerdatei in die Code-Behind-Datei.
    '''</remarks>
    Protected WithEvents TestSQL_Btn As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''SQLTable_ListBox-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Modifizieren verschieben Sie die Felddeklaration aus der Designerdatei in die Code-Behind-Datei.
    '''</remarks>
    Protected WithEvents SQLTable_ListBox As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''SQLSave_Btn-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Modifizieren verschieben Sie die Felddeklaration aus der Designerdatei in die Code-Behind-Datei.
    '''</remarks>
    Protected WithEvents SQLSave_Btn As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Info_Lbl-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Modifizieren verschieben Sie die Felddeklaration aus der Designerdatei in die Code-Behind-Datei.
    '''</remarks>
    Protected WithEvents Info_Lbl As Global.System.Web.UI.WebControls.Label
End Class

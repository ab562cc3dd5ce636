''' <summary>
''' Shows 1.5 as number and currency text in the current culture, then asks the master page to set
''' up script variables and emit a_bln_fin=true.
''' </summary>
Public Class ejemplo
    Inherits System.Web.UI.Page
    Protected lbl_numeros As WebControls.Label

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        lbl_numeros.Text = (1.5).ToString("N") & " " & (1.5).ToString("C")
        Dim t_master As MasterPage = CType(Master, MasterPage)
        t_master.s_inicializaVarsJS()
        t_master.s_aplicarScript(Me, "var a_bln_fin=true;", True)
    End Sub
End Class

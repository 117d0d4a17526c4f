Partial Public Class FrmPrint05
    Inherits System.Web.UI.Page

    ''' <summary>As FrmPrint04's: changing the year triggers no reload.</summary>
    Private Sub DDLAcmYear_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DDLAcmYear.SelectedIndexChanged

    End Sub

    ''' <summary>Picking plans reloads the outlay list.</summary>
    Private Sub DDLPlan_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DDLPlan.SelectedIndexChanged
        LoadOulData(Nothing)
    End Sub
End Class

' Reacts to list selections on this page: changing the plan reloads data through LoadOulData with
' Nothing, while changing the year does nothing.
Partial Public Class FrmPrint04
    Inherits System.Web.UI.Page


    Private Sub DDLAcmYear_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DDLAcmYear.SelectedIndexChanged

    End Sub

    Private Sub DDLPlan_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DDLPlan.SelectedIndexChanged
        LoadOulData(Nothing)
    End Sub
End Class

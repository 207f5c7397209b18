''' <summary>
''' Once the form is first shown, runs three startup steps in this order.
''' </summary>
Public Class frmLaucher
    Private Sub frmLaucher_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        KhoiTaoDuLieu()
        CapNhatCauTruc()
        CheckBanMoi()
    End Sub
End Class

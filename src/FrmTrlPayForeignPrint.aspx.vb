''' <summary>列印：一筆帳務的動支編號、往來單位、簽證付款明細與出差旅費(以頁面的 UC 唯讀顯示)</summary>
Partial Public Class FrmTrlPayForeignPrint
    Inherits MyCoreTools.MyBasePage

    Protected WithEvents UCActWordNum1, UCActPayMix1, UCActPayVisaMix1, UCActPayTrl1, UCActPayTrlDtl1 As MyCoreTools.MyBaseUC

    Private Sub FrmTrlPayForeignPrint_Init(sender As Object, e As EventArgs) Handles Me.Init
        CheckAuthentication = True
        CheckSession = True
        AddMetaNoCache = True
    End Sub

    Private Sub FrmTrlPayForeignPrint_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Every control is given the same five keys here, so each control's own queries select the
        ' same payment record.
        For Each objUC As MyCoreTools.MyBaseUC In {UCActWordNum1, UCActPayMix1, UCActPayVisaMix1, UCActPayTrl1, UCActPayTrlDtl1}
            ' Val turns a missing or non-numeric query value into 0 instead of throwing, so a bare
            ' URL sets every key to 0.
            objUC.AcmYear = Val(Request.QueryString("acmYear"))
            objUC.AcmNo = Val(Request.QueryString("acmNo"))
            objUC.AcmNo1 = Val(Request.QueryString("acmNo1"))
            objUC.acpPayYear = Val(Request.QueryString("acpPayYear"))
            ' The query key acpPayNo fills acpPayNoPrv, the key the controls query by.
            objUC.acpPayNoPrv = Val(Request.QueryString("acpPayNo"))
        Next
    End Sub
End Class

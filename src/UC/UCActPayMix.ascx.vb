Imports DB.BaseSql.DAT
Imports DB.ActMixPay.DAT.DAL

Namespace Global.UI.ActMixPay.UC
    ''' <summary>帳務本身：往來單位與金額合計</summary>
    Public Class UCActPayMix
        Inherits MyCoreTools.MyBaseUC

        Protected WithEvents TBAcpPayName As TextBox
        Protected WithEvents LBAcpMoney As Label

        Public Property acpPayNoNew As Integer
        ''' <summary>
        ''' The page sets these before SaveData, and the apvMoney values of both tables are summed
        ''' into acpMoney.
        ''' </summary>
        Public Property actPayVisaDT As DataTable
        Public Property actPayVisa1DT As DataTable

        Protected Overrides Sub ShowData()
            Dim dt As DataTable = actPayMix.GetSelectDT(AcmYear, AcmNo, AcmNo1, acpPayYear, acpPayNoPrv)
            ' Appending "" turns a null name into text; with no row both fields are blank.
            TBAcpPayName.Text = If(dt.Rows.Count > 0, dt.Rows(0)("acpPayName") & "", "")
            LBAcpMoney.Text = If(dt.Rows.Count > 0, String.Format("{0:N0}", dt.Rows(0)("acpMoney")), "")
        End Sub

        Public Sub AddData()
            TBAcpPayName.Text = ""
            LBAcpMoney.Text = ""
        End Sub

        Public Sub EditData()
            ShowData()
        End Sub

        Public Sub SaveData(parTrans As SqlTransaction)
            Dim decMoney As Decimal = 0
            For Each dt As DataTable In {actPayVisaDT, actPayVisa1DT}
                ' A missing table is skipped and Val counts blank or non-numeric amounts as 0,
                ' e.g. 1200 and a blank in one table plus 300 in the other give 1500.
                If dt IsNot Nothing Then decMoney += dt.AsEnumerable().Sum(Function(dr) Val(dr("apvMoney") & ""))
            Next
            ' PayKeys supplies the key parameters that the INSERT and PayKeyWhere rely on (@year
            ' through @payNoPrv); only the three value parameters are added here.
            Dim aryParams() As Object = PayKeys.Concat({"@payNo", acpPayNoNew, "@payName", TBAcpPayName.Text.Trim(), "@money", decMoney}).ToArray()
            ' Only AddWaiting inserts; every other page action updates the existing row.
            If PageAction = MyCoreTools.EnumFun.PageAction.AddWaiting Then
                DBFun.Exec("INSERT INTO actPayMix (acmYear, acmNo, acmNo1, acpPayYear, acpPayNoPrv, acpPayNo, acpPayName, acpMoney) " &
                           "VALUES (@year, @acmNo, @acmNo1, @payYear, @payNoPrv, @payNo, @payName, @money)", parTrans.Connection, parTrans, aryParams)
            Else
                DBFun.Exec("UPDATE actPayMix SET acpPayNo = @payNo, acpPayName = @payName, acpMoney = @money" & PayKeyWhere, parTrans.Connection, parTrans, aryParams)
            End If
        End Sub

        ''' <summary>
        ''' The delete and the money update share the caller's transaction, so a rollback undoes
        ''' both.
        ''' </summary>
        Public Sub DeleteData(parTrans As SqlTransaction)
            DeletePayRows("actPayMix", parTrans)
            BL.DALRIVIKTrl.Biz.CheckTrlData.UpdateMainTableMoneyTrl2(AcmYear, AcmNo, AcmNo1, acpPayYear, acpPayNoPrv, parTrans.Connection, parTrans) '動支已付金額隨之更新
        End Sub
    End Class
End Namespace

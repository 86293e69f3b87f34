Imports DB.ActMixPay.DAT.DAL

Namespace Global.UI.ActMixPay.UC
    ''' <summary>動支的帳務編號清單(新增中為 0)與所選帳務的批號</summary>
    Public Class UCAcpPayNoPrv
        Inherits MyCoreTools.MyBaseUC

        Protected WithEvents DDLAcpPayNoPrv As DropDownList
        Protected WithEvents LBAcpPayNo As Label

        Public Overrides Property acpPayNoPrv As Integer
            Get
                ' Val gives 0 when nothing is selected and for the 新增 item, whose value is 0.
                Return Val(DDLAcpPayNoPrv.SelectedValue)
            End Get
            Set(value As Integer)
                ' A value not in the list is added as its own item first, so assigning a serial
                ' before SetUCData loads the list still selects it.
                If DDLAcpPayNoPrv.Items.FindByValue(value) Is Nothing Then DDLAcpPayNoPrv.Items.Add(value.ToString())
                DDLAcpPayNoPrv.SelectedValue = value
            End Set
        End Property

        ''' <summary>所選帳務的批號</summary>
        Public ReadOnly Property acpPayNo As Integer
            Get
                Dim dt As DataTable = actPayMix.GetSelectDT(AcmYear, AcmNo, AcmNo1, AcmYear, acpPayNoPrv)
                Return If(dt.Rows.Count > 0, dt.Rows(0)("acpPayNo"), 0)
            End Get
        End Property

        ''' <summary>重新載入帳務清單，所選帳務仍在時保留</summary>
        Public Sub SetUCData()
            ' The selection is saved before Clear drops it, and it is restored only if that serial
            ' is still in the reloaded list.
            Dim strKeep As String = acpPayNoPrv.ToString()
            DDLAcpPayNoPrv.Items.Clear()
            For Each dr As DataRow In actPayMix.GetSelectDT(AcmYear, AcmNo, AcmNo1, AcmYear, Nothing).Rows
                DDLAcpPayNoPrv.Items.Add(New ListItem(dr("acpPayNoPrv") & "　" & dr("acpPayName"), dr("acpPayNoPrv")))
            Next
            If DDLAcpPayNoPrv.Items.FindByValue(strKeep) IsNot Nothing Then DDLAcpPayNoPrv.SelectedValue = strKeep
        End Sub

        Public Sub AddData()
            DDLAcpPayNoPrv.Items.Insert(0, New ListItem("新增", "0"))
            DDLAcpPayNoPrv.SelectedIndex = 0
        End Sub

        Public Sub EditData()
            DDLAcpPayNoPrv.Enabled = False
        End Sub

        Protected Overrides Sub OnPreRender(e As EventArgs)
            ' Runs after the event handlers and overrides the Enabled value set in EditData, so
            ' IsEditing alone decides whether the list is locked.
            DDLAcpPayNoPrv.Enabled = Not IsEditing
            ' acpPayNo queries the database on each read; with no matching row it shows 0.
            LBAcpPayNo.Text = acpPayNo
            MyBase.OnPreRender(e)
        End Sub
    End Class
End Namespace

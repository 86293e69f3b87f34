Imports MyDBTools

Namespace Global.DB.BaseSql.DAT
    ''' <summary>執行 SQL，參數以名稱、值成對傳入；未給連線時自開連線，給了連線時帶上其進行中的交易</summary>
    Public Class DBFun
        Private Shared Function NewCommand(parSql As String, parCn As SqlConnection, parTrans As SqlTransaction, parParams() As Object) As SqlCommand
            ' An explicit transaction wins. Otherwise the pending one registered on this
            ' connection is used, or none.
            Dim cm As New SqlCommand(parSql, parCn, If(parTrans, DBSQLTool.GetPendingTrans(parCn)))
            ' Parameters come as name/value pairs, so the count must be even. A Nothing value is
            ' sent as DBNull.
            For intIdx As Integer = 0 To parParams.Length - 1 Step 2
                cm.Parameters.AddWithValue(parParams(intIdx), If(parParams(intIdx + 1), DBNull.Value))
            Next
            Return cm
        End Function

        Public Shared Function GetDT(parSql As String, parCn As SqlConnection, parTrans As SqlTransaction, ParamArray parParams() As Object) As DataTable
            Dim dt As New DataTable
            ' The local connection is used only when the caller passes none. SqlDataAdapter.Fill
            ' opens a closed connection itself and closes it afterwards.
            Using cn As New SqlConnection(DBSQLTool.ConnectionString)
                Call New SqlDataAdapter(NewCommand(parSql, If(parCn, cn), parTrans, parParams)).Fill(dt)
            End Using
            Return dt
        End Function

        Public Shared Function Exec(parSql As String, parCn As SqlConnection, parTrans As SqlTransaction, ParamArray parParams() As Object) As Integer
            Using cn As New SqlConnection(DBSQLTool.ConnectionString)
                ' The local connection is opened only when it will actually be used; a caller's
                ' connection must already be open.
                If parCn Is Nothing Then cn.Open()
                Return NewCommand(parSql, If(parCn, cn), parTrans, parParams).ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>將 DataTable 各列新增到同名資料表</summary>
        Public Shared Sub InsertRows(parTable As String, parDT As DataTable, parCn As SqlConnection, parTrans As SqlTransaction)
            Dim aryCol = parDT.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray()
            ' Column names serve as both the target columns and the parameter names. For columns
            ' (a, b) this builds "INSERT INTO T (a, b) VALUES (@a, @b)", so the table needs
            ' columns with the same names.
            Dim strSql As String = "INSERT INTO " & parTable & " (" & String.Join(", ", aryCol) & ") VALUES (@" & String.Join(", @", aryCol) & ")"
            For Each dr As DataRow In parDT.Rows
                ' Each row is inserted with its own statement on the same connection and
                ' transaction.
                Exec(strSql, parCn, parTrans, aryCol.SelectMany(Function(c) New Object() {"@" & c, dr(c)}).ToArray())
            Next
        End Sub
    End Class

    Public Class BasePayMDL
        ''' <summary>更新動支編號的最終確定旗號與時間</summary>
        Public Shared Sub UpdateMyFinalFlag(parAcmYear As Integer, parAcmWordNum As String, parFinalFlag As String, parFinalDTime As String, parUserNo As String, parStage As String,
                                            parCm As SqlCommand, parCn As SqlConnection, parTrans As SqlTransaction)
            ' Updates every main record with that word number in the year, not a single row.
            DBFun.Exec("UPDATE actMain SET acmFinalFlag = @flag, acmFinalDTime = @dtime WHERE acmYear = @year AND acmWordNum = @wordNum",
                       parCn, parTrans, "@flag", parFinalFlag, "@dtime", parFinalDTime, "@year", parAcmYear, "@wordNum", parAcmWordNum)
        End Sub
    End Class
End Namespace

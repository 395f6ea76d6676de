Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

''' <summary>
''' One change-request approval policy (tbl_ChangeRequestPolicies): its name and the
''' instructions shown to approvers.
''' </summary>
Public Class ChangeRequestPolicy

    Public Property ConnectionString As String = String.Empty
    Public Property PolicyID As Integer = 0
    Public Property PolicyName As String = String.Empty
    Public Property PolicyDetails As String = String.Empty

    ''' <summary>
    ''' Loads the policy PolicyID. Returns False when there is none.
    ''' </summary>
    Public Function Get_ChangeRequestPolicy() As Boolean
        Dim db As New SqlDatabase(ConnectionString)
        Dim cmd As DbCommand = db.GetSqlStringCommand("SELECT PolicyName, PolicyDetails FROM tbl_ChangeRequestPolicies WHERE PolicyID = @PolicyID")
        db.AddInParameter(cmd, "PolicyID", DbType.Int32, PolicyID)
        Dim ds As DataSet = db.ExecuteDataSet(cmd)
        If ds.Tables(0).Rows.Count = 0 Then Return False
        PolicyName = ds.Tables(0).Rows(0)("PolicyName").ToString
        PolicyDetails = ds.Tables(0).Rows(0)("PolicyDetails").ToString
        Return True
    End Function

End Class

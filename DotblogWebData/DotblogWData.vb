' Wraps one SQL Server connection, command and data reader, built from the "WebData" app setting
' and the SQLString property. Callers either open a reader in one step, or build the command, add
' parameters to adocWD, then open a reader or run an update.
Imports System.Data.SqlClient
Imports System.Configuration
Public Class DotblogWData
    Private ConnString As String = System.Configuration.ConfigurationManager.AppSettings("WebData")
    Private _sqlstring As String
    Public ConnWD As SqlConnection
    Public adocWD As SqlCommand
    Public dtrWD As SqlDataReader
    '
    Property SQLString() As String
        Get
            Return _sqlstring
        End Get
        Set(ByVal Value As String)
            _sqlstring = Value
        End Set
    End Property
    '
    Public Sub OpenBasicReader()
        ConnWD = New SqlConnection(ConnString)
        adocWD = New SqlCommand(SQLString, ConnWD)
        ConnWD.Open()
        dtrWD = adocWD.ExecuteReader()
    End Sub
    '
    Public Sub CloseBasicReader()
        dtrWD.Close()
        ConnWD.Close()
    End Sub
    '
    Public Sub OpenParameterSet()
        ConnWD = New SqlConnection(ConnString)
        ' The connection is left closed so parameters can be added before OpenParameterReader or
        ' ExecuteDataUpdater opens it.
        adocWD = New SqlCommand(SQLString, ConnWD)
    End Sub
    '
    Public Sub OpenParameterReader()
        ConnWD.Open()
        dtrWD = adocWD.ExecuteReader()
    End Sub
    '
    Public Sub CloseParameterReader()
        dtrWD.Close()
        ConnWD.Close()
    End Sub
    '
    Public Sub ExecuteDataUpdater()
        ConnWD.Open()
        Try
            adocWD.ExecuteNonQuery()
        Finally
            ConnWD.Close()
        End Try
    End Sub
End Class

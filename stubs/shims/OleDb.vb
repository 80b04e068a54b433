' Stand-in shim, not the real OleDb provider: the OleDb classes the part uses, on the Jet stand-in
' (Stubs.Jet, SQLite underneath).
Namespace Global.System.Data.OleDb
    Public Class OleDbConnection
        Inherits Stubs.Jet.JetConnection
        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub
    End Class

    Public Class OleDbCommand
        Inherits Stubs.Jet.JetCommand(Of OleDbDataReader)
        Public Sub New(sql As String, connection As OleDbConnection)
            MyBase.New(sql, connection)
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Inherits Stubs.Jet.JetDataAdapter
        Public Sub New(sql As String, connection As OleDbConnection)
            MyBase.New(sql, connection)
        End Sub
    End Class

    Public Class OleDbDataReader
        Inherits Stubs.Jet.JetDataReader
    End Class
End Namespace

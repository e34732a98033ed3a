' Stand-in for the Jet OLE DB provider (System.Data.OleDb), which Mono lacks.
' Only the members that frmPopServer calls; the work is handed to SQLite through
' Microsoft.Data.Sqlite, so mail.mdb is a SQLite file here.
Namespace Global.System.Data.OleDb

    Public Enum OleDbType
        VarWChar = 202
    End Enum

    Public Class OleDbConnection
        Inherits SqliteConnection

        ' Jet's "Provider=...;Data Source=..." without the provider
        Public Overrides Property ConnectionString As String
            Get
                Return MyBase.ConnectionString
            End Get
            Set(ByVal value As String)
                MyBase.ConnectionString = Regex.Replace(value & "", "Provider=[^;]*;?", "")
            End Set
        End Property
    End Class

    Public Class OleDbCommand
        Inherits SqliteCommand

        Public Sub New()
        End Sub

        Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
            MyBase.New(sql, connection)
        End Sub

        ' Jet binds each ? by its place, SQLite by name: the n-th ? becomes the n-th parameter's name
        Public Overrides Function ExecuteReader(ByVal behavior As CommandBehavior) As SqliteDataReader
            Dim parts() As String = CommandText.Split("?"c)
            If parts.Length > 1 Then
                Dim sql As String = parts(0)
                For i As Integer = 1 To parts.Length - 1
                    sql = sql + "@" + Parameters(i - 1).ParameterName + parts(i)
                Next
                CommandText = sql
            End If
            Return MyBase.ExecuteReader(behavior)
        End Function
    End Class

    Public Class OleDbParameter
        Inherits SqliteParameter

        Private _SourceVersion As DataRowVersion = DataRowVersion.Current

        Public Sub New(ByVal name As String, ByVal type As OleDbType, ByVal size As Integer, ByVal sourceColumn As String)
            MyBase.New(name, SqliteType.Text, size, sourceColumn)
        End Sub

        Public Sub New(ByVal name As String, ByVal type As OleDbType, ByVal size As Integer, ByVal direction As ParameterDirection, ByVal isNullable As Boolean, ByVal precision As Byte, ByVal scale As Byte, ByVal sourceColumn As String, ByVal sourceVersion As DataRowVersion, ByVal value As Object)
            Me.New(name, type, size, sourceColumn)
            _SourceVersion = sourceVersion
        End Sub

        ' the adapter binds the row's Original values to the Original_ parameters
        Public Overrides Property SourceVersion As DataRowVersion
            Get
                Return _SourceVersion
            End Get
            Set(ByVal value As DataRowVersion)
                _SourceVersion = value
            End Set
        End Property
    End Class

    Public Class OleDbDataAdapter
        Inherits DbDataAdapter
    End Class

End Namespace

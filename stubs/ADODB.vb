' Stand-in for ADO (ADODB), the COM data library that the library reads its database through; there
' is no COM here. It has only the members that the library calls, and hands the SQL to SQLite
' through Microsoft.Data.Sqlite.

Namespace ADODB

    Public Class Connection
        Private mDb As SqliteConnection

        Public Sub Open(ByVal ConnectionString As String)
            mDb = New SqliteConnection(ConnectionString)
            mDb.Open()
        End Sub

        ''' <summary>
        ''' Runs the SQL and returns every row it gave, read at once, so that the caller may change
        ''' the table while it walks them.
        ''' </summary>
        Public Function Execute(ByVal CommandText As String, Optional ByRef RecordsAffected As Object = Nothing, _
                                Optional ByVal Options As Integer = -1) As Recordset
            Dim Rst As New Recordset
            Using Cmd As SqliteCommand = mDb.CreateCommand()
                Cmd.CommandText = CommandText
                Using Reader As SqliteDataReader = Cmd.ExecuteReader()
                    Do While Reader.Read()
                        Dim Row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                        For intCol As Integer = 0 To Reader.FieldCount - 1
                            Row(Reader.GetName(intCol)) = Reader.GetValue(intCol)
                        Next
                        Rst.Rows.Add(Row)
                    Loop
                    RecordsAffected = Reader.RecordsAffected
                End Using
            End Using
            Return Rst
        End Function
    End Class

    Public Class Recordset
        Friend ReadOnly Rows As New List(Of Dictionary(Of String, Object))
        Private mPos As Integer

        Public ReadOnly Property EOF() As Boolean
            Get
                Return mPos >= Rows.Count
            End Get
        End Property

        ''' <summary>The current row's column, whatever the case of its name.</summary>
        Public ReadOnly Property Fields(ByVal Name As String) As Field
            Get
                Return New Field(Rows(mPos)(Name))
            End Get
        End Property

        Public Sub MoveNext()
            mPos += 1
        End Sub
    End Class

    Public Class Field
        Public ReadOnly Value As Object

        Friend Sub New(ByVal pValue As Object)
            Value = pValue
        End Sub
    End Class

End Namespace

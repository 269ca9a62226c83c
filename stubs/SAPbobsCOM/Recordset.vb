' Stand-in for the DI API's Recordset (see Company.vb): DoQuery hands the SQL to PostgreSQL, turning [Name]
' into "Name", and keeps the rows it returns.
Imports System.Text.RegularExpressions
Imports Npgsql

Public Class Recordset
    Private ReadOnly company As Company
    Private names As New List(Of String)
    Private rows As New List(Of Object())
    Private position As Integer

    Friend Sub New(company As Company)
        Me.company = company
    End Sub

    Public Sub DoQuery(sql As String)
        ' Every bracketed text is rewritten, including text inside string literals, whereas the DI
        ' API passes the SQL unchanged to the database.
        Using command As New NpgsqlCommand(Regex.Replace(sql, "\[([^\]]*)\]", """$1"""), company.Connection)
            Using reader = command.ExecuteReader()
                names = New List(Of String)
                rows = New List(Of Object())
                For i = 0 To reader.FieldCount - 1
                    names.Add(reader.GetName(i))
                Next
                While reader.Read()
                    Dim values(reader.FieldCount - 1) As Object
                    reader.GetValues(values)
                    rows.Add(values)
                End While
            End Using
        End Using
        position = 0
    End Sub

    Public ReadOnly Property RecordCount As Integer
        Get
            Return rows.Count
        End Get
    End Property

    Public ReadOnly Property EoF As Boolean
        Get
            Return position >= rows.Count
        End Get
    End Property

    Public Sub MoveFirst()
        position = 0
    End Sub

    Public Sub MoveNext()
        position += 1
    End Sub

    Public ReadOnly Property Fields As Fields
        Get
            Return New Fields(Function(index) New Field With {.Value = ValueOf(index)})
        End Get
    End Property

    Private Function ValueOf(index As Object) As Object
        Dim column As Integer
        If TypeOf index Is Integer Then
            column = index
        Else
            column = names.FindIndex(Function(n) String.Equals(n, index, StringComparison.OrdinalIgnoreCase))
            If column < 0 Then Throw New ArgumentException("Field not found: " & index)
        End If
        Return rows(position)(column)
    End Function
End Class

Public Class Fields
    Private ReadOnly lookup As Func(Of Object, Field)

    Friend Sub New(lookup As Func(Of Object, Field))
        Me.lookup = lookup
    End Sub

    Public Function Item(index As Object) As Field
        Return lookup(index)
    End Function
End Class

Public Class Field
    Public Property Value As Object
End Class

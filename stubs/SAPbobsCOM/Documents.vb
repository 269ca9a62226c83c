' Stand-in for the DI API's Documents object (see Company.vb), for A/R invoices and sales orders: GetByKey reads
' the header, its lines and its expenses from the document tables, and Update writes them back.
Imports Npgsql

Public Class Documents
    Private ReadOnly company As Company
    Private ReadOnly headerTable As String
    Private ReadOnly prefix As String
    Private docEntry As Integer
    Public Property CardCode As String
    Public Property DocDate As Date
    Public Property BPL_IDAssignedToInvoice As Integer
    Public Property Lines As New Document_Lines
    Public Property Expenses As New Document_Expenses
    Public Property UserFields As New UserFields

    Friend Sub New(company As Company, objectType As BoObjectTypes)
        Me.company = company
        headerTable = If(objectType = BoObjectTypes.oInvoices, "OINV", "ORDR")
        prefix = If(objectType = BoObjectTypes.oInvoices, "INV", "RDR")
    End Sub

    ''' <summary>
    ''' Calling it again on the same object appends the rows and re-adds the user fields, throwing
    ''' on the duplicate key, where the DI API replaces the loaded document.
    ''' </summary>
    Public Function GetByKey(docEntry As Integer) As Boolean
        Me.docEntry = docEntry
        Dim header = Query("SELECT * FROM """ & headerTable & """ WHERE ""DocEntry"" = @entry")
        If header.Count = 0 Then Return False
        CardCode = header(0)("CardCode")
        DocDate = header(0)("DocDate")
        BPL_IDAssignedToInvoice = If(IsDBNull(header(0)("BPLId")), 0, header(0)("BPLId"))
        For Each column In header(0)
            If column.Key.StartsWith("U_") Then UserFields.Values.Add(column.Key, New Field With {.Value = column.Value})
        Next
        Lines.Rows.AddRange(Query("SELECT * FROM """ & prefix & "1"" WHERE ""DocEntry"" = @entry ORDER BY ""LineNum"""))
        Expenses.Rows.AddRange(Query("SELECT * FROM """ & prefix & "3"" WHERE ""DocEntry"" = @entry ORDER BY ""LineNum"""))
        Return True
    End Function

    ''' <summary>Returns 0 when saved, else an error code that the company's GetLastError gives back.</summary>
    Public Function Update() As Integer
        ' Writes back only user fields, lines and expenses, with no check of item or expense codes
        ' and no recalculation of the document's totals, both of which the DI API does on Update.
        Try
            Using transaction = company.Connection.BeginTransaction()
                For Each field In UserFields.Values
                    Execute("UPDATE """ & headerTable & """ SET """ & field.Key & """ = @p0 WHERE ""DocEntry"" = @entry", field.Value.Value)
                Next
                SaveRows(prefix & "1", Lines)
                SaveRows(prefix & "3", Expenses)
                transaction.Commit()
            End Using
            Return 0
        Catch ex As Exception
            Return company.SetLastError(ex)
        End Try
    End Function

    ''' <summary>Updates each row that has a LineNum and inserts the rows that Add made, numbering them on.</summary>
    Private Sub SaveRows(table As String, rows As DocumentRows)
        For Each row In rows.Rows
            Dim columns As New List(Of String)(row.Keys)
            columns.Remove("DocEntry")
            columns.Remove("LineNum")
            Dim values = columns.ConvertAll(Function(c) row(c)).ToArray()
            Dim parameters = columns.ConvertAll(Function(c) "@p" & columns.IndexOf(c))
            If row.ContainsKey("LineNum") Then
                Execute("UPDATE """ & table & """ SET " & String.Join(", ", columns.ConvertAll(Function(c) """" & c & """ = " & parameters(columns.IndexOf(c)))) &
                        " WHERE ""DocEntry"" = @entry AND ""LineNum"" = " & CInt(row("LineNum")), values)
            Else
                row("LineNum") = Execute("SELECT COALESCE(MAX(""LineNum"") + 1, 0) FROM """ & table & """ WHERE ""DocEntry"" = @entry")
                Execute("INSERT INTO """ & table & """ (""DocEntry"", ""LineNum"", """ & String.Join(""", """, columns) & """) VALUES (@entry, " &
                        CInt(row("LineNum")) & ", " & String.Join(", ", parameters) & ")", values)
            End If
        Next
    End Sub

    Private Function Execute(sql As String, ParamArray values As Object()) As Object
        Using command As New NpgsqlCommand(sql, company.Connection)
            command.Parameters.AddWithValue("entry", docEntry)
            For i = 0 To values.Length - 1
                command.Parameters.AddWithValue("p" & i, If(values(i), DBNull.Value))
            Next
            Return command.ExecuteScalar()
        End Using
    End Function

    Private Function Query(sql As String) As List(Of Dictionary(Of String, Object))
        Dim result As New List(Of Dictionary(Of String, Object))
        Using command As New NpgsqlCommand(sql, company.Connection)
            command.Parameters.AddWithValue("entry", docEntry)
            Using reader = command.ExecuteReader()
                While reader.Read()
                    Dim row As New Dictionary(Of String, Object)
                    For i = 0 To reader.FieldCount - 1
                        row(reader.GetName(i)) = reader.GetValue(i)
                    Next
                    result.Add(row)
                End While
            End Using
        End Using
        Return result
    End Function
End Class

Public Class UserFields
    Friend ReadOnly Values As New Dictionary(Of String, Field)(StringComparer.OrdinalIgnoreCase)

    Public ReadOnly Property Fields As Fields
        Get
            Return New Fields(Function(name) Values(name))
        End Get
    End Property
End Class

''' <summary>A document's lines or expenses, one column-to-value map a row; the properties read and write the
''' row that SetCurrentLine or Add picked.</summary>
Public MustInherit Class DocumentRows
    Friend ReadOnly Rows As New List(Of Dictionary(Of String, Object))
    Protected Current As Dictionary(Of String, Object)

    Public ReadOnly Property Count As Integer
        Get
            Return Rows.Count
        End Get
    End Property

    Public Sub SetCurrentLine(lineNum As Integer)
        Current = Rows(lineNum)
    End Sub

    Public Sub Add()
        Current = New Dictionary(Of String, Object) From {{"LineTotal", 0D}, {"TaxCode", ""}}
        Rows.Add(Current)
    End Sub

    Public Property LineTotal As Decimal
        Get
            Return Current("LineTotal")
        End Get
        Set(value As Decimal)
            Current("LineTotal") = value
        End Set
    End Property

    Public Property TaxCode As String
        Get
            Return Current("TaxCode").ToString
        End Get
        Set(value As String)
            Current("TaxCode") = value
        End Set
    End Property
End Class

Public Class Document_Lines
    Inherits DocumentRows

    Public Property ItemCode As String
        Get
            Return Current("ItemCode").ToString
        End Get
        Set(value As String)
            Current("ItemCode") = value
        End Set
    End Property

    ''' <summary>Setting the quantity or the price sets the line total to their product.</summary>
    Public Property Quantity As Decimal
        Get
            Return If(Current.ContainsKey("Quantity"), Current("Quantity"), 0D)
        End Get
        Set(value As Decimal)
            Current("Quantity") = value
            LineTotal = value * Price
        End Set
    End Property

    Public Property Price As Decimal
        Get
            Return If(Current.ContainsKey("Price"), Current("Price"), 0D)
        End Get
        Set(value As Decimal)
            Current("Price") = value
            LineTotal = value * Quantity
        End Set
    End Property
End Class

Public Class Document_Expenses
    Inherits DocumentRows

    Public Property ExpenseCode As Integer
        Get
            Return Current("ExpnsCode")
        End Get
        Set(value As Integer)
            Current("ExpnsCode") = value
        End Set
    End Property
End Class

Namespace Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' Conditions for a BLL's Retrieve: each is a field, an operator, a value and the conjunction
    ''' that joins it to the one before ("" means AND). The BLL turns them into a WHERE clause with
    ''' the values as parameters.
    ''' </summary>
    Public Class Criteria
        Friend ReadOnly Items As New List(Of Object())

        Public Sub Add(ByVal field As String, ByVal op As String, ByVal value As Object, ByVal conjunction As String)
            Items.Add(New Object() {field, op, value, conjunction})
        End Sub

        Friend Function ToWhere(ByVal command As Npgsql.NpgsqlCommand) As String
            Dim where As New System.Text.StringBuilder
            For i As Integer = 0 To Items.Count - 1
                If i > 0 Then where.Append(If(CStr(Items(i)(3)) = "", " AND ", " " & CStr(Items(i)(3)) & " "))
                where.Append(Items(i)(0) & " " & Items(i)(1) & " @p" & i)
                command.Parameters.AddWithValue("p" & i, If(Items(i)(2), DBNull.Value))
            Next
            Return If(where.Length = 0, "", " WHERE " & where.ToString())
        End Function
    End Class

End Namespace

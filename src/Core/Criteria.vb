Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>
    ''' Conditions for a Retrieve, each a column, an operator and a value written as SQL by the
    ''' caller; sJoin ties it to the conditions before it ("AND" when empty).
    ''' </summary>
    Public Class Criteria
        Private ReadOnly _stbWhere As New System.Text.StringBuilder

        Public Sub Add(sField As String, sOperator As String, sValue As String, sJoin As String)
            If _stbWhere.Length > 0 Then
                _stbWhere.Append(" " & If(sJoin = "", "AND", sJoin) & " ")
            End If
            _stbWhere.Append(sField & " " & sOperator & If(sOperator.ToUpper() = "IN", " (" & sValue & ")", " " & sValue))
        End Sub

        ''' <summary>The WHERE clause of the conditions, or "" when there are none.</summary>
        Friend ReadOnly Property WhereClause As String
            Get
                Return If(_stbWhere.Length = 0, "", " WHERE " & _stbWhere.ToString())
            End Get
        End Property
    End Class
End Namespace

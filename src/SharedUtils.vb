Public Module SharedUtils

    ''' <summary>
    ''' Literal de cadena T-SQL: el valor entre comillas simples, con sus comillas duplicadas.
    ''' </summary>
    Public Function SQLString(ByVal aValue As Object) As String
        If IsDBNull(aValue) OrElse IsNothing(aValue) Then
            Return "''"
        End If

        Return "'" & aValue.ToString().Replace("'", "''") & "'"
    End Function

End Module

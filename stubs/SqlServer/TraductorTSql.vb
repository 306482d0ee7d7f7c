' Sustituto de SQL Server (System.Data.SqlClient): reescribe en el dialecto de PostgreSQL las
' formas de T-SQL que envía el programa: corchetes [nombre], SELECT TOP n, EXEC proc args y
' UPDATE alias SET ... FROM tabla alias [JOIN ...] WHERE ... . ISNULL, GETDATE y el esquema
' dbo existen en la base de datos (db/00_funciones.sql); los parámetros @nombre los entiende Npgsql.
Imports System.Text
Imports System.Text.RegularExpressions

Namespace SqlServer

    Public Module TraductorTSql

        Private Const OPCIONES As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

        Public Function Traducir(ByVal aSql As String) As String
            Dim lSql As String = QuitaCorchetes(aSql)
            lSql = TraduceUpdateFrom(lSql)
            lSql = TraduceTop(lSql)
            Return TraduceExec(lSql)
        End Function

        ''' <summary>
        ''' Copia del SQL de igual longitud con el contenido de literales '...' e identificadores
        ''' "..." cambiado por "_", y, si aSoloNivel0, también lo que va entre paréntesis. Así las
        ''' búsquedas de palabras clave y comas sólo ven el nivel superior de la sentencia.
        ''' </summary>
        Private Function Mascara(ByVal aSql As String, ByVal aSoloNivel0 As Boolean) As String
            Dim lCar() As Char = aSql.ToCharArray
            Dim lComilla As Char = Nothing
            Dim lNivel As Integer = 0
            For i As Integer = 0 To lCar.Length - 1
                Dim c As Char = lCar(i)
                If lComilla <> Nothing Then
                    If c = lComilla Then lComilla = Nothing Else lCar(i) = "_"c
                ElseIf c = "'"c OrElse c = """"c Then
                    lComilla = c
                ElseIf c = "("c Then
                    lNivel += 1
                ElseIf c = ")"c Then
                    lNivel -= 1
                ElseIf aSoloNivel0 AndAlso lNivel > 0 Then
                    lCar(i) = "_"c
                End If
            Next
            Return New String(lCar)
        End Function

        ''' <summary>
        ''' [nombre] pasa a nombre (o a "nombre" en minúsculas si no es un identificador simple).
        ''' </summary>
        Private Function QuitaCorchetes(ByVal aSql As String) As String
            Dim lMascara As String = Mascara(aSql, False)
            Dim lRes As New StringBuilder
            Dim i As Integer = 0
            While i < aSql.Length
                Dim lFin As Integer = If(lMascara(i) = "["c, aSql.IndexOf("]"c, i), -1)
                If lFin > i Then
                    Dim lNombre As String = aSql.Substring(i + 1, lFin - i - 1)
                    lRes.Append(If(Regex.IsMatch(lNombre, "^\w+$"), lNombre, """" & lNombre.ToLowerInvariant & """"))
                    i = lFin + 1
                Else
                    lRes.Append(aSql(i))
                    i += 1
                End If
            End While
            Return lRes.ToString
        End Function

        ''' <summary>
        ''' SELECT [DISTINCT] TOP n ... pasa a SELECT [DISTINCT] ... LIMIT n.
        ''' </summary>
        Private Function TraduceTop(ByVal aSql As String) As String
            Dim m As Match = Regex.Match(aSql, "^(\s*SELECT\s+(?:DISTINCT\s+)?)TOP\s*\(?\s*(\d+)\s*\)?\s", OPCIONES)
            If Not m.Success Then Return aSql
            Return m.Groups(1).Value & aSql.Substring(m.Length).TrimEnd().TrimEnd(";"c) & " LIMIT " & m.Groups(2).Value
        End Function

        ''' <summary>
        ''' EXEC proc a, @b = c pasa a SELECT * FROM proc(a, b => c).
        ''' </summary>
        Private Function TraduceExec(ByVal aSql As String) As String
            Dim m As Match = Regex.Match(aSql, "^\s*EXEC(?:UTE)?\s+([\w\.""]+)(.*?)[\s;]*$", OPCIONES)
            If Not m.Success Then Return aSql
            Dim lArgumentos As New List(Of String)
            For Each lArg As String In PartePorComas(m.Groups(2).Value)
                If lArg.Trim.Length = 0 Then Continue For
                lArgumentos.Add(Regex.Replace(lArg.Trim, "^@(\w+)\s*=\s*", "$1 => ", OPCIONES))
            Next
            Return "SELECT * FROM " & m.Groups(1).Value & "(" & String.Join(", ", lArgumentos) & ")"
        End Function

        ''' <summary>
        ''' UPDATE alias SET alias.col = ... FROM tabla alias [JOIN ...] [WHERE cond]. Sin JOIN
        ''' pasa a UPDATE tabla AS alias SET col = ... [WHERE cond]; con JOIN la tabla se une
        ''' consigo misma por ctid: UPDATE tabla AS t__upd SET col = ... FROM tabla alias JOIN ...
        ''' WHERE t__upd.ctid = alias.ctid [AND (cond)].
        ''' </summary>
        Private Function TraduceUpdateFrom(ByVal aSql As String) As String
            Dim lNivel0 As String = Mascara(aSql, True)
            Dim mUpd As Match = Regex.Match(lNivel0, "^\s*UPDATE\s+(\w+)\s+SET\s", OPCIONES)
            If Not mUpd.Success Then Return aSql
            Dim lAlias As String = mUpd.Groups(1).Value
            Dim mFrom As Match = Regex.Match(lNivel0.Substring(mUpd.Length), "\sFROM\s+([\w\.]+)\s+(?:AS\s+)?(\w+)\b", OPCIONES)
            If Not mFrom.Success OrElse Not String.Equals(mFrom.Groups(2).Value, lAlias, StringComparison.OrdinalIgnoreCase) Then Return aSql

            Dim lInicioFrom As Integer = mUpd.Length + mFrom.Index
            Dim lTabla As String = mFrom.Groups(1).Value
            Dim lAsignaciones As New List(Of String)
            For Each lAsig As String In PartePorComas(aSql.Substring(mUpd.Length, lInicioFrom - mUpd.Length))
                lAsignaciones.Add(Regex.Replace(lAsig.Trim, "^" & lAlias & "\.", "", OPCIONES))
            Next

            Dim lInicioResto As Integer = lInicioFrom + mFrom.Length
            Dim mWhere As Match = Regex.Match(lNivel0.Substring(lInicioResto), "\sWHERE\s", OPCIONES)
            Dim lUniones As String = aSql.Substring(lInicioResto, If(mWhere.Success, mWhere.Index, aSql.Length - lInicioResto))
            Dim lCondicion As String = If(mWhere.Success, aSql.Substring(lInicioResto + mWhere.Index + mWhere.Length), "")

            If lUniones.Trim.Length = 0 Then
                Return "UPDATE " & lTabla & " AS " & lAlias & " SET " & String.Join(", ", lAsignaciones) & If(mWhere.Success, " WHERE " & lCondicion, "")
            End If
            Return "UPDATE " & lTabla & " AS t__upd SET " & String.Join(", ", lAsignaciones) &
                   " FROM " & lTabla & " " & lAlias & lUniones &
                   " WHERE t__upd.ctid = " & lAlias & ".ctid" & If(mWhere.Success, " AND (" & lCondicion & ")", "")
        End Function

        ''' <summary>
        ''' Parte el texto por las comas del nivel superior (fuera de paréntesis y literales).
        ''' </summary>
        Private Function PartePorComas(ByVal aTexto As String) As List(Of String)
            Dim lMascara As String = Mascara(aTexto, True)
            Dim lPartes As New List(Of String)
            Dim lInicio As Integer = 0
            For i As Integer = 0 To aTexto.Length - 1
                If lMascara(i) = ","c Then
                    lPartes.Add(aTexto.Substring(lInicio, i - lInicio))
                    lInicio = i + 1
                End If
            Next
            lPartes.Add(aTexto.Substring(lInicio))
            Return lPartes
        End Function

    End Module

End Namespace

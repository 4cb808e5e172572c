' Pulls single arguments out of formula text and builds argument lists for formulas.
' extractParameter scans the text after the first "(" and tracks quotes, nested parentheses and
' braces, so that only top-level argSeparator characters split arguments. addStringParameter
' stores one extracted argument in a StringMap under a given name. addArgument appends one
' argument, optionally wrapped as name(argument), to a formula passed by reference, always
' followed by argSeparator.
Partial Public Class CrystalBallUtil

    'Extracts param-th parameter from formula
    'param includes string delimiters if string is passed
    Function extractParameter(ByRef formula As String, ByRef param As Integer)
        Dim txt As String, pos As Integer, comma As Integer, par As Integer, brace As Integer, stringOn As Boolean, exitLoop As Boolean


        'par=-1 when past the parantheses already
        stringOn = False
        exitLoop = False
        comma = 1
        par = 0
        brace = 0
        txt = ""

        ' InStr returns 0 when there is no "(", so pos becomes 1, the scan is skipped and the
        ' result is "".
        pos = InStr(formula, "(") : pos += 1
        If pos <> 1 Then
            ' comma is the 1-based index of the current argument. For example, "f(a,g(b,c),d)"
            ' with param 2 yields "g(b,c)", because the comma inside g is at depth 1 and is not
            ' counted.
            Do While comma <= param And pos <= Len(formula) And Not exitLoop
                If Mid(formula, pos, 1) = """" Then
                    If stringOn Then stringOn = False Else stringOn = True
                End If
                If Mid(formula, pos, 1) = "(" And Not stringOn Then
                    par += 1
                End If
                If Mid(formula, pos, 1) = "{" And Not stringOn Then
                    brace += 1
                End If
                If Mid(formula, pos, 1) = ")" And Not stringOn Then
                    par -= 1
                End If
                If Mid(formula, pos, 1) = "}" And Not stringOn Then
                    brace -= 1
                End If
                If Not stringOn And par = 0 And brace = 0 Then
                    If Mid(formula, pos, 1) = argSeparator Then
                        comma += 1
                    End If
                End If
                If Not stringOn Then
                    ' An argument that exists but is empty comes back as a single space, which
                    ' tells it apart from a missing argument ("").
                    If comma > param And txt = "" Then txt = " "
                    ' The closing parenthesis of the outer call drives par to -1 and ends the
                    ' scan.
                    If par = -1 Then exitLoop = True
                    If par <> 0 And par <> -1 And comma = param Then
                        txt += Mid(formula, pos, 1)
                    Else
                        If Mid(formula, pos, 1) <> argSeparator And par <> -1 And param = comma Then
                            txt += Mid(formula, pos, 1)
                        End If
                        If Mid(formula, pos, 1) = argSeparator And brace <> 0 And param = comma Then
                            txt += Mid(formula, pos, 1)
                        End If
                    End If
                Else
                    If comma = param Then
                        txt += Mid(formula, pos, 1)
                    End If
                End If

                pos += 1
            Loop
        End If
        extractParameter = txt
    End Function

    Sub addStringParameter(ByRef map As StringMap, ByRef formula As String, ByRef param As Integer, ByRef name As String)
        map.addElement(name, extractParameter(formula, param).ToString)
    End Sub


    Sub addArgument(ByRef formula As String, ByRef name As Object, ByRef argument As String)
        If name Is Nothing Then
            ' With no name, the argument is appended as is; the trailing separator is kept in both
            ' branches.
            formula = formula + argument + argSeparator
        Else
            formula = formula + name.ToString + "(" + argument.ToString + ")" + argSeparator
        End If
    End Sub

End Class

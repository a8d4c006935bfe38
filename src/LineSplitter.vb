' Reads one line of text such as "X10 Y-2,5 S" into an AllAxes position. A regular expression
' splits the line into tokens: an axis letter with a number, an S flag, or an end marker. Any text
' left unmatched between them becomes a token of its own. A second pass converts each token and
' stores it with SetAxis. An S anywhere on the line marks the parsed values saved through SetTo.
Imports System.Text.RegularExpressions

Class LineSplitter
    ''' <summary>
    ''' Matches A, B, C, X, Y or Z with an optional sign and a number using "." or "," as decimal
    ''' mark (such as "12", "1,5" or ".5"), or an S, or the "@" end marker, ignoring case. Spaces
    ''' after a token are taken into that token.
    ''' </summary>
    Private Const sControlsPattern = "(([abcxyz]\s*[+-]?([0-9]+([\.,][0-9]*)?|[\.,][0-9]+)\s*)|(s\s*)|(@))"

    ''' <summary>
    ''' Returns False if any token fails to parse, but axes already set by valid tokens stay changed
    ''' in Axes. Axes not named on the line keep their previous values and move flags.
    ''' </summary>
    Shared Function GetCoordsFromLine(ByVal sor As String, ByRef Axes As AllAxes) As Boolean

        Dim ok As Boolean = True
        Dim col As Collection
        Dim v As String
        Dim a As String
        Dim cord As Double
        Dim v_out As String
        Dim v_out_ind, lv_ind As Integer
        Dim S_found As Boolean

        sor = Trim(sor.Replace(vbTab, ""))
        v_out = ""
        v_out_ind = 0
        lv_ind = 0
        ' The "@" marker makes sure there is always a last match, so text after the last real
        ' token is still collected as a gap before it.
        sor &= "@"
        col = New Collection
        v = ""
        S_found = False
        Try
            For Each m As Match In Regex.Matches(sor, sControlsPattern, _
                                                RegexOptions.IgnoreCase Or RegexOptions.Compiled)
                v_out = m.Groups(1).Value
                v_out_ind = m.Groups(1).Index
                ' Text skipped between the previous match and this one becomes its own token, so
                ' the second pass can reject it. Mid counts from 1, hence lv_ind + 1.
                If v_out_ind <> lv_ind Then
                    v = Mid(sor, lv_ind + 1, v_out_ind - lv_ind)
                    v = Trim(v.ToUpper)
                    col.Add(v)
                End If

                lv_ind = v_out_ind + m.Groups(1).Length
                v = Trim(v_out.ToUpper)
                col.Add(v)

            Next
        Catch tte As TimeoutException
            ' A regex timeout stops the parse before any axis has been changed.
            Console.WriteLine("Oops!")
            Return False
        End Try

        ' Example: "x1,5 Y-2 s" gives the tokens X1,5, Y-2, S and @. X is set to 1.5 and Y to -2,
        ' both with move on, and S_found becomes True.
        For Each v In col
            v = v.Replace(" ", "")
            a = Left(v, 1)
            If a = "A" Then
                ' A ',' decimal mark is read as a '.', and numbers are read the same in every
                ' culture.
                If Double.TryParse(Mid(v, 2).Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, cord) Then
                    Axes.SetAxis(4, cord, True)
                Else
                    Console.WriteLine("Cannot parse '" & v & "'")
                    ok = False
                End If
            ElseIf a = "B" Then
                If Double.TryParse(Mid(v, 2).Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, cord) Then
                    Axes.SetAxis(5, cord, True)
                Else
                    Console.WriteLine("Cannot parse '" & v & "'")
                    ok = False
                End If
            ElseIf a = "C" Then
                If Double.TryParse(Mid(v, 2).Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, cord) Then
                    Axes.SetAxis(6, cord, True)
                Else
                    Console.WriteLine("Cannot parse '" & v & "'")
                    ok = False
                End If
            ElseIf a = "X" Then
                If Double.TryParse(Mid(v, 2).Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, cord) Then
                    Axes.SetAxis(1, cord, True)
                Else
                    Console.WriteLine("Cannot parse '" & v & "'")
                    ok = False
                End If
            ElseIf a = "Y" Then
                If Double.TryParse(Mid(v, 2).Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, cord) Then
                    Axes.SetAxis(2, cord, True)
                Else
                    Console.WriteLine("Cannot parse '" & v & "'")
                    ok = False
                End If
            ElseIf a = "Z" Then
                If Double.TryParse(Mid(v, 2).Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, cord) Then
                    Axes.SetAxis(3, cord, True)
                Else
                    Console.WriteLine("Cannot parse '" & v & "'")
                    ok = False
                End If
            ElseIf a = "S" Then
                S_found = True
            ElseIf a = "@" Then

            Else
                ' Any other token, including skipped text, makes the line fail.
                Console.WriteLine("Cannot parse '" & v & "'")
                ok = False
            End If
        Next

        ' Calling SetTo with the current values changes no coordinate; it only marks the position
        ' saved and updates the LED. This happens only when the whole line parsed.
        If ok And S_found Then
            With Axes
                .SetTo(.X, .Y, .Z, .A, .B, .C)
            End With
        End If

        GetCoordsFromLine = ok
    End Function



End Class

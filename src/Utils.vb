''' <summary>
''' Converts bytes and numbers to text. One function writes a byte array as uppercase hexadecimal,
''' one truncates a double in place if its text form shows a decimal separator, and one picks the
''' high or low hex digits of an integer. The functions share no state.
''' </summary>
Module Utils

    Friend Function ToHexString(data As Byte()) As String
        Dim datalen = data.Length
        ' An empty array gives New Char(-1), which has zero length, so the result is an empty
        ' string.
        Dim value = New Char(datalen * 2 - 1) {}
        Dim i = 0

        While i < datalen
            Dim b = data(i)
            Dim c = CInt(b >> 4)
            ' Values above 9 add 55 to reach 'A' to 'F', so byte &H3C becomes "3C".
            value(i * 2) = ChrW(If(c > 9, c + 55, c + 48))
            c = CInt(b And &HF)
            value(i * 2 + 1) = ChrW(If(c > 9, c + 55, c + 48))
            i += 1
        End While

        Return New String(value)
    End Function

    Friend Sub RoundDown(ByRef Numb As Double)
        Dim sVar As String
        Dim lVar As Integer
        Dim i As Integer

        ' The number is converted to text using the current culture, so either a point or a comma
        ' may mark the fraction.
        sVar = Trim(Numb)
        lVar = Len(sVar)
        For i = 1 To lVar
            If Mid(sVar, i, 1) = "." Or Mid(sVar, i, 1) = "," Then
                ' This truncates toward zero, so 12.7 becomes 12, -12.7 becomes -12 and 1.23E-05
                ' becomes 0. A value with no separator is left unchanged.
                Numb = Fix(Numb)
                Exit Sub
            End If
        Next i
        ' no points
    End Sub

    Friend Function GetHexLorR(Value As Integer, Optional bLeft As Boolean = False) As String
        Dim sHex As String
        sHex = Hex(Value)'Left and right - incoming 2 bytes
        ' For example, &H1A2 gives "1" on the left and "A2" on the right. Hex strings of 5 to 7
        ' digits, or of 1 or 2 digits when the left part is asked for, return "0".
        Select Case Len(sHex)
            Case 1, 2
                If bLeft Then
                    GetHexLorR = 0
                Else
                    GetHexLorR = sHex
                End If
            Case 3
                If bLeft Then
                    GetHexLorR = Left(sHex, 1)
                Else
                    GetHexLorR = Right(sHex, 2)
                End If
            Case 4
                If bLeft Then
                    GetHexLorR = Left(sHex, 2)
                Else
                    GetHexLorR = Right(sHex, 2)
                End If
            Case 8
                If bLeft Then
                    GetHexLorR = Mid(sHex, 5, 2)
                Else
                    GetHexLorR = Right(sHex, 2)
                End If

            Case Else
                GetHexLorR = 0
        End Select

    End Function

End Module

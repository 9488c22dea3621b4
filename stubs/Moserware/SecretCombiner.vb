' Stand-in for the secret-sharing library that JoinSplitSecrets calls: no registry serves
' it. It joins Shamir shares over GF(256) (the field of AES, polynomial x^8 + x^4 + x^3 + x + 1).
' Share format, one share a line: "<x>-<hex>", where x is the share's point (1 to 255, decimal)
' and hex holds one byte of the share for each byte of the secret (upper or lower case). Every
' byte of the secret is a polynomial's value at 0; share x holds that polynomial's value at x. All
' the lines given are used, so the secret comes back when at least as many shares as the
' polynomial's degree plus one are joined. Blank lines are skipped.
Namespace Global.Moserware.Security.Cryptography

    Public Class CombinedSecret
        Public Property RecoveredTextString As String
    End Class

    Public NotInheritable Class SecretCombiner

        Public Shared Function Combine(ByVal shares As String) As CombinedSecret
            Dim points As New List(Of Integer)
            Dim values As New List(Of Byte())
            For Each line As String In shares.Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                Dim parts As String() = line.Trim().Split("-"c)
                points.Add(Integer.Parse(parts(0)))
                Dim hex As String = parts(1)
                Dim bytes(hex.Length \ 2 - 1) As Byte
                For i As Integer = 0 To bytes.Length - 1
                    bytes(i) = Convert.ToByte(hex.Substring(i * 2, 2), 16)
                Next
                values.Add(bytes)
            Next

            Dim secret(values(0).Length - 1) As Byte
            For b As Integer = 0 To secret.Length - 1
                Dim sum As Integer = 0
                For i As Integer = 0 To points.Count - 1
                    ' Lagrange basis at 0: the product of x_j / (x_j - x_i); minus is xor here.
                    Dim basis As Integer = 1
                    For j As Integer = 0 To points.Count - 1
                        If j <> i Then basis = Multiply(basis, Multiply(points(j), Inverse(points(j) Xor points(i))))
                    Next
                    sum = sum Xor Multiply(values(i)(b), basis)
                Next
                secret(b) = CByte(sum)
            Next
            Return New CombinedSecret With {.RecoveredTextString = System.Text.Encoding.UTF8.GetString(secret)}
        End Function

        Private Shared Function Multiply(ByVal a As Integer, ByVal b As Integer) As Integer
            Dim product As Integer = 0
            While b <> 0
                If (b And 1) <> 0 Then product = product Xor a
                a <<= 1
                If (a And &H100) <> 0 Then a = a Xor &H11B
                b >>= 1
            End While
            Return product
        End Function

        Private Shared Function Inverse(ByVal a As Integer) As Integer
            ' a^254 is a's inverse in GF(256).
            Dim result As Integer = 1
            For i As Integer = 1 To 254
                result = Multiply(result, a)
            Next
            Return result
        End Function
    End Class

End Namespace

Imports System.Globalization
Module modHelpers


    ' --- Universal Safe Decimal Parser ---
    Public Function GetSafeDec(input As Object) As Decimal
        ' 1. FAIL-SAFE: If input is Nothing, NULL, or Empty, return 0 immediately.
        If input Is Nothing OrElse IsDBNull(input) Then Return 0

        Try
            ' 2. Convert to clean string
            Dim s As String = input.ToString().ToUpper().Trim()

            ' 3. Remove Currency and Text symbols
            s = s.Replace("AED", "").Replace("DHS", "").Replace(" ", "")

            ' 4. Handle Commas (e.g. "1,500.50")
            ' If it has both decimal and comma, remove comma.
            If s.Contains(",") AndAlso s.Contains(".") Then
                s = s.Replace(",", "")
            ElseIf s.Contains(",") Then
                ' Commas are treated as thousands separators and stripped.
                s = s.Replace(",", "")
            End If

            ' 5. Final Parse using InvariantCulture (Dot is always decimal separator here)
            If String.IsNullOrEmpty(s) Then Return 0

            Dim d As Decimal = 0
            If Decimal.TryParse(s, NumberStyles.Any, CultureInfo.InvariantCulture, d) Then
                Return d
            End If

            ' 6. Comma-as-decimal fallback
            If s.Contains(",") Then
                s = s.Replace(",", ".")
                If Decimal.TryParse(s, NumberStyles.Any, CultureInfo.InvariantCulture, d) Then
                    Return d
                End If
            End If

            Return 0
        Catch ex As Exception
            Return 0
        End Try
    End Function


End Module

Imports System.Globalization

Module modHelpers

    Public Function GetSafeDec(input As Object) As Decimal
        If input Is Nothing OrElse IsDBNull(input) Then Return 0D
        Try
            ' [1] Cleanup: Remove all currency codes (AED, DHS) and handle formatting
            Dim sVal As String = input.ToString().ToUpper().Trim()
            sVal = sVal.Replace("AED", "").Replace("DHS", "").Replace(" ", "")

            ' [2] Comma/Dot handling
            ' If it contains BOTH, the comma is treated as the thousands separator
            If sVal.Contains(",") AndAlso sVal.Contains(".") Then
                ' Standard 1,234.56 -> Remove thousands separator (comma)
                sVal = sVal.Replace(",", "")
            ElseIf sVal.Contains(",") Then
                ' If it ONLY has a comma, it is also treated as a thousands separator (e.g. "1,000")
                sVal = sVal.Replace(",", "")
            End If

            ' [3] Safe Parse
            If String.IsNullOrEmpty(sVal) Then Return 0D

            ' First try a direct invariant parse (handles 40.0, 500.00)
            Dim result As Decimal = 0D
            If Decimal.TryParse(sVal, NumberStyles.Any, CultureInfo.InvariantCulture, result) Then Return result

            ' Fallback: retry with the comma as decimal separator
            If sVal.Contains(",") Then
                sVal = sVal.Replace(",", ".")
                If Decimal.TryParse(sVal, NumberStyles.Any, CultureInfo.InvariantCulture, result) Then Return result
            End If
        Catch ex As Exception
        End Try
        Return 0D
    End Function

    Public Function GetSafeInt(input As Object) As Integer
        If input Is Nothing OrElse IsDBNull(input) Then Return 0
        Try
            Return Convert.ToInt32(Math.Round(GetSafeDec(input)))
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' SQL Business Day Expression: Shifts any time before 5:00 AM back 24 hours.
    ''' </summary>
    Public Function GetBusinessDaySQL(colName As String) As String
        Return $"DATE(IF(HOUR({colName}) < 5, DATE_SUB({colName}, INTERVAL 1 DAY), {colName}))"
    End Function

End Module

Imports System.Globalization

Namespace Global.Datedll
    ''' <summary>
    ''' Formats a date (a Date, or day-first text such as "01/01/1100 01:01:01") with an
    ''' Oracle-style mask: dd day, mm month, yyyy year, hh24 hours, mi minutes, ss seconds.
    ''' </summary>
    Public Class DateClass
        ''' <summary>
        ''' A Date is used as it is; anything else is turned into text and parsed with en-GB rules,
        ''' so "02/03/2020" means 2 March. Text that will not parse throws FormatException to the
        ''' caller.
        ''' </summary>
        Public Function FormatString(ByVal value As Object, ByVal mask As String) As String
            Dim dtValue As Date
            If TypeOf value Is Date Then
                dtValue = CDate(value)
            Else
                dtValue = Date.Parse(CStr(value), New CultureInfo("en-GB"))
            End If
            Return dtValue.ToString(ToNetMask(mask), CultureInfo.InvariantCulture)
        End Function

        Private Function ToNetMask(ByVal mask As String) As String
            Dim tokens() As String = {"yyyy", "hh24", "hh12", "mon", "mm", "dd", "hh", "mi", "ss", "yy", "am", "pm"}
            Dim netTokens() As String = {"yyyy", "HH", "hh", "MMM", "MM", "dd", "hh", "mm", "ss", "yy", "tt", "tt"}
            Dim result As New Text.StringBuilder
            Dim pos As Integer = 0
            While pos < mask.Length
                ' Tokens are tried in array order and case-insensitively, so "yyyy" wins over "yy"
                ' and "hh24" wins over "hh". For "dd/MM/yyyy" the result is "dd\/MM\/yyyy",
                ' because "MM" matches the month token "mm".
                Dim found As Integer = Array.FindIndex(tokens, Function(t) String.Compare(mask, pos, t, 0, t.Length, True) = 0)
                If found >= 0 Then
                    result.Append(netTokens(found))
                    pos += tokens(found).Length
                Else
                    ' Unmatched characters are escaped so .NET prints them literally, which keeps
                    ' "/" as "/" instead of a culture's date separator.
                    result.Append("\" & mask(pos))
                    pos += 1
                End If
            End While
            Return result.ToString()
        End Function
    End Class
End Namespace

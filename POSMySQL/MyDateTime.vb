Namespace GlobalFunctions

    ''' <summary>
    ''' Date and time values as SQL literals, to be put unquoted into a statement.
    ''' </summary>
    Public Class MyDateTime

        ''' <summary>
        ''' The current date and time, such as {ts '2024-03-05 14:30:00'}.
        ''' </summary>
        Public Function CurrentDateTime() As String
            Return "{ts '" & Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'}"
        End Function

        ''' <summary>
        ''' A date, such as {d '2024-03-05'} for FormatDate(5, 3, 2024).
        ''' </summary>
        Public Function FormatDate(ByVal Day As Integer, ByVal Month As Integer, ByVal Year As Integer) As String
            Return "{d '" & New Date(Year, Month, Day).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "'}"
        End Function

    End Class

End Namespace

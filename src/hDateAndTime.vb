''' <summary>
''' Time spans as the arguments write them: Seconds, mm:ss, hh:mm:ss or dd:hh:mm:ss.
''' </summary>
Module hDateAndTime

    ''' <summary>
    ''' Reads Seconds, mm:ss, hh:mm:ss or dd:hh:mm:ss, so 90 is 90 seconds and 01:30 is 1 minute
    ''' 30 seconds. Anything else throws.
    ''' </summary>
    Public Function TimeStringToSpan(ByVal Input As String) As TimeSpan

        Dim Parts() As String = Input.Split(":"c)
        ' Seconds, minutes, hours and days, read from the last part backwards.
        Dim PartSeconds() As Long = {1, 60, 3600, 86400}
        Dim Total As Long = 0
        Dim Value As Long

        For n As Integer = 0 To Parts.Length - 1
            If n >= PartSeconds.Length OrElse Not Long.TryParse(Parts(Parts.Length - 1 - n), Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture, Value) Then
                Throw New FormatException("Time wrong, must be Seconds or mm:ss or hh:mm:ss or dd:hh:mm:ss: " & Input)
            End If
            Total += Value * PartSeconds(n)
        Next

        Return TimeSpan.FromSeconds(Total)

    End Function

    ''' <summary>
    ''' hh:mm:ss, with the days in front only when there are any, in the form TimeStringToSpan reads.
    ''' </summary>
    Public Function TimeSpanToShortString(ByVal Span As TimeSpan) As String

        If Span.Days > 0 Then
            Return Span.ToString("d\:hh\:mm\:ss", Globalization.CultureInfo.InvariantCulture)
        End If

        Return Span.ToString("hh\:mm\:ss", Globalization.CultureInfo.InvariantCulture)

    End Function

End Module

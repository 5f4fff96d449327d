''' <summary>
''' Helpers shared by the program's parts.
''' </summary>
Public Module Common

    ''' <summary>
    ''' Reports an error on standard error and as a trace line, and returns so that the caller
    ''' goes on.
    ''' </summary>
    Public Sub DealError(ByVal sText As String)
        Console.Error.WriteLine("Error: " & sText)
        DiagnosticsOutput("Error: " & sText)
    End Sub

    Public Sub DiagnosticsOutput(ByVal sText As String)
        Trace.WriteLine(sText)
    End Sub

    Public Function GetGuid(ByVal bBraces As Boolean) As String
        Return Guid.NewGuid.ToString(If(bBraces, "B", "D")).ToUpper
    End Function

    ''' <summary>
    ''' True for an explicit true word or a non-zero number. An empty value is neither true nor
    ''' false.
    ''' </summary>
    Public Function IsTrue(ByVal sValue As String) As Boolean
        Select Case UCase(Trim(sValue))
            Case "TRUE", "YES", "Y", "ON", "T" : Return True
        End Select
        Return IsNumeric(sValue) AndAlso Val(sValue) <> 0
    End Function

    ''' <summary>
    ''' True for an explicit false word or zero.
    ''' </summary>
    Public Function IsFalse(ByVal sValue As String) As Boolean
        Select Case UCase(Trim(sValue))
            Case "FALSE", "NO", "N", "OFF", "F" : Return True
        End Select
        Return IsNumeric(sValue) AndAlso Val(sValue) = 0
    End Function

    ''' <summary>
    ''' "BUSY" gives "Busy".
    ''' </summary>
    Public Function Proper(ByVal sText As String) As String
        Return CultureInfo.CurrentCulture.TextInfo.ToTitleCase(LCase(sText))
    End Function

    ''' <summary>
    ''' "Today", "Tomorrow" or "Yesterday", else the weekday and date, followed by the short time
    ''' unless bDateOnly.
    ''' </summary>
    Public Function NiceDateTime(ByVal dDate As Date, ByVal bDateOnly As Boolean) As String
        Dim sText As String
        Select Case DateDiff(DateInterval.Day, Today, dDate.Date)
            Case 0 : sText = "Today"
            Case 1 : sText = "Tomorrow"
            Case -1 : sText = "Yesterday"
            Case Else : sText = Format(dDate, "ddd d MMM yyyy")
        End Select
        If bDateOnly Then Return sText
        Return sText & " " & Format(dDate, "t")
    End Function

    Public Function DigitsOnly(ByVal sText As String) As String
        Return New String(sText.Where(Function(c) Char.IsDigit(c)).ToArray)
    End Function

End Module

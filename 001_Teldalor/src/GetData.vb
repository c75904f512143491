''' <summary>
''' The meter list, MeterList.txt beside the program: a line a meter, its name, a tab, then its ID,
''' whose characters 2 to 5 are the model number.
''' </summary>
Public Class GetData
    Private ReadOnly meters As String()() = IO.File.ReadAllLines(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(GetData).Assembly.Location), "MeterList.txt")) _
        .Where(Function(line) line.Contains(ControlChars.Tab)).Select(Function(line) line.Split(ControlChars.Tab)).ToArray()

    Public Function getMeterNames() As String()
        Return meters.Select(Function(meter) meter(0)).ToArray()
    End Function

    ''' <summary>
    ''' The ID of the meter with this name, or "" when the list has none.
    ''' </summary>
    Public Function getMeterID(ByVal MName As String) As String
        For Each meter As String() In meters
            If meter(0) = MName Then
                Return meter(1)
            End If
        Next
        Return ""
    End Function
End Class

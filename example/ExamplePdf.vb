Module ExamplePdf
    Public Function RunPdf(ByVal job As String, ByVal args As String()) As Integer
        Console.WriteLine("not joined yet")
        Return 1
    End Function
End Module

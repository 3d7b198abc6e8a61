' Converts a MIFF fax file into a multipage TIFF: Program <miff> <tiff> <page block>
Module Program
    Function Main(args As String()) As Integer
        AddHandler [global].Status, Sub(message) Console.WriteLine("Status: " & message)
        Try
            Console.WriteLine("Result: " & Miff2Tiff.ConvertMiff2Tiff(args(0), args(1), args(2), 0))
            Return 0
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return 1
        End Try
    End Function
End Module

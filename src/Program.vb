Module Program
    ''' <summary>
    ''' Lists the dossier of each file named, in turn.
    ''' </summary>
    Sub Main(args As String())
        If args.Length = 0 Then Console.WriteLine("Usage: BMPViewFileDossier FILE...")
        For Each filePath As String In args
            Console.WriteLine(GetBMPSignature(filePath))
        Next
    End Sub
End Module

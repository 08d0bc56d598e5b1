''' <summary>
''' Runs the ActiveSync verification against one server, as the library's caller does:
''' Example HOST SSL ACCOUNT PASSWORD. Ends with 0 when every test passed, 1 otherwise.
''' </summary>
Module Program

    Function Main(ByVal Args As String()) As Integer
        If Args.Length < 4 Then
            Console.WriteLine("usage: dotnet run --project example -- HOST SSL ACCOUNT PASSWORD")
            Return 2
        End If
        Dim Config As New TargetConfiguration(Args(0), Boolean.Parse(Args(1)), Args(2), Args(3))
        Dim AllPassed As Boolean = True
        For Each Test As VerificationTest In New VerificationTest() {New OptionsTest, New FolderSyncTest}
            Dim Passed As Boolean = Test.Execute(Config)
            Console.WriteLine("{0}: {1}", Test.DisplayName, Test.ResultMessage)
            Console.WriteLine(Test.RequestData)
            Console.WriteLine(Test.ResponseData)
            If Not Passed Then
                AllPassed = False
                Console.WriteLine("Error: {0}", Test.VerificationError.Message)
                Console.WriteLine("Analysis: {0}", Test.VerificationErrorAnalysis)
            End If
            Console.WriteLine()
        Next
        Return If(AllPassed, 0, 1)
    End Function

End Module

' The library's example: next numbers of counters, the users and the date format of a CIS home.
Imports System.Data
Imports Advanced.DataLibrary

Module Program
    Function Main(ByVal args As String()) As Integer
        ' Both the home folder and at least one counter code are required, and exit code 2 marks a
        ' usage error.
        If args.Length < 2 Then
            Console.WriteLine("Usage: Example <home folder> <counter code> [<counter code> ...]")
            Return 2
        End If

        ' A missing COUNTERS table leaves mInitialized False, and mErrorMessage then says why.
        Dim cis As New Legacy(DataProvider.FreeTable, args(0), "COUNTERS")
        Console.WriteLine("Initialized: " & cis.mInitialized)
        If Not cis.mInitialized Then
            Console.WriteLine(cis.mErrorMessage)
            Return 1
        End If

        ' Skip(1) passes over the home folder, so each remaining argument is a counter code that
        ' advances by one per call.
        For Each code As String In args.Skip(1)
            Console.WriteLine("Counter " & code & ": " & cis.GetCounter(code))
        Next
        For Each user As DataRow In cis.GetUsers().Tables(0).Rows
            Console.WriteLine("User " & user("C_USERID").ToString() & ": " & user("C_NAME").ToString())
        Next
        Console.WriteLine("Date format: " & cis.GetDateFormat())
        Return 0
    End Function
End Module

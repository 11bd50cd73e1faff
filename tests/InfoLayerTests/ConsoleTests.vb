''' <summary>
''' Tests the console helper's argument splitting, its variable store and its error handling.
''' Variables, ERROR_MODE and CONSOLE_QUEUE are shared state, so each test that changes them clears
''' them again in a Finally block.
''' </summary>
Public Class ConsoleTests

    <Fact>
    Public Sub ArgumentsSplitOnSpacesOutsideQuotes()
        ' Runs of spaces count as one separator, and quotes group words and are then dropped. A
        ' doubled quote inside a word yields one literal quote.
        Dim args() As String = ConsoleHelper.CreateArgs("copy ""my file""   x a""""b")
        Assert.Equal({"copy", "my file", "x", "a""b"}, args)
        ' The four entries pass CheckArgs with 3 and throw with 2.
        ConsoleHelper.CheckArgs(args, 3)
        Assert.Throws(Of Exception)(Sub() ConsoleHelper.CheckArgs(args, 2))
    End Sub

    <Fact>
    Public Sub VariablesSetApplyCheckAndDelete()
        ConsoleHelper.SetVariable("who", "World")
        ConsoleHelper.SetVariable("who", "you")
        ConsoleHelper.SetVariable("empty", "")
        Try
            Dim text As String = "hello {WHO} {who}"
            ConsoleHelper.ApplyVariables(text)
            ' Only the upper-case token is replaced, and the lower-case {who} is left as it is.
            ' The second SetVariable overwrote World.
            Assert.Equal("hello you {who}", text)
            ConsoleHelper.CheckVariable("WHO")
            ' A variable holding an empty string fails CheckVariable just as a missing one does.
            Assert.Throws(Of Exception)(Sub() ConsoleHelper.CheckVariable("EMPTY"))
            ' Setting Nothing deletes the variable and also removes its name from
            ' CONSOLE_VARIABLE_NAMES.
            ConsoleHelper.SetVariable("who", Nothing)
            Assert.Throws(Of Exception)(Sub() ConsoleHelper.CheckVariable("WHO"))
            Assert.False(CONSOLE_VARIABLE_NAMES.Contains("WHO"))
        Finally
            ConsoleHelper.SetVariable("who", Nothing)
            ConsoleHelper.SetVariable("empty", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub ErrorModeDecidesWhetherTheQueueIsDropped()
        ' By default ErrorMode is on and ExitOnError is off. With ErrorMode on, ConsoleError
        ' empties the pending queue; with it off, the queued entry stays.
        Assert.True(ConsoleHelper.ErrorMode)
        Assert.False(ConsoleHelper.ExitOnError)
        CONSOLE_QUEUE.Add("next")
        ConsoleHelper.ConsoleError("failed")
        Assert.Equal(0, CONSOLE_QUEUE.Count)
        ConsoleHelper.ErrorMode = False
        Try
            CONSOLE_QUEUE.Add("next")
            ConsoleHelper.ConsoleError("failed")
            Assert.Equal(1, CONSOLE_QUEUE.Count)
            ' ChangeDirectory reports a missing directory through its return value, not by
            ' throwing.
            Assert.False(ConsoleHelper.ChangeDirectory("/no/such/dir"))
        Finally
            CONSOLE_QUEUE.Clear()
            ' Clearing the ERROR_MODE variable brings ErrorMode back to its default for later
            ' tests.
            ConsoleHelper.SetVariable("ERROR_MODE", Nothing)
        End Try
    End Sub

End Class

''' <summary>
''' The ConsoleHelper class contains information and utility routines for console scripts and applications.
''' </summary>
Public Class ConsoleHelper

  Private Sub New()

  End Sub

  ''' <summary>
  ''' Gets or sets if errors stop the execution of a console command or script.
  ''' </summary>
  ''' <value>Boolean</value>
  ''' <returns>Boolean</returns>
  Public Shared Property ErrorMode As Boolean
    Get
      ' ERROR_MODE defaults to True when it was never set, so errors clear the queue unless a
      ' script turns this off.
      If Not CONSOLE_VARIABLES.Contains("ERROR_MODE") Then
        Return True
      End If
      ' The setter stores "true" or "false", which Boolean.Parse reads back regardless of case.
      Return Boolean.Parse(CType(CONSOLE_VARIABLES.Item("ERROR_MODE"), String))
    End Get
    Set(ByVal value As Boolean)
      SetVariable("ERROR_MODE", value.ToString.ToLower)
    End Set
  End Property
  ''' <summary>
  ''' Gets or sets the logfile path name for the console.
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  Public Shared Property LogFile As String
    Get
      If Not CONSOLE_VARIABLES.Contains("LOG_FILE") Then
        Return ""
      End If
      Return CType(CONSOLE_VARIABLES.Item("LOG_FILE"), String)
    End Get
    Set(ByVal value As String)
      ' The stored path is lower-cased; ConsoleWrite puts a name with no backslash into
      ' CurrentDirectory.
      SetVariable("LOG_FILE", value.ToLower)
    End Set
  End Property
  ''' <summary>
  ''' Gets or sets the current directory for the console.
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  Public Shared Property CurrentDirectory As String
    Get
      If Not CONSOLE_VARIABLES.Contains("CURR_DIR") Then
        Return ""
      End If
      Return CType(CONSOLE_VARIABLES.Item("CURR_DIR"), String)
    End Get
    Set(ByVal value As String)
      SetVariable("CURR_DIR", value.ToLower)
    End Set
  End Property
  ''' <summary>
  ''' Gets or sets the current input for the console.
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  Public Shared Property CurrentInput As String
    Get
      If Not CONSOLE_VARIABLES.Contains("CURR_INPUT") Then
        Return ""
      End If
      Return CType(CONSOLE_VARIABLES.Item("CURR_INPUT"), String)
    End Get
    Set(ByVal value As String)
      SetVariable("CURR_INPUT", value.ToLower)
    End Set
  End Property

  ''' <summary>
  ''' Defaults to False, so ConsoleError ends the process only after both this and ErrorMode are set
  ''' to True.
  ''' </summary>
  Public Shared Property ExitOnError As Boolean
    Get
      If Not CONSOLE_VARIABLES.Contains("EXIT_ON_ERROR") Then
        Return False
      End If
      Return Boolean.Parse(CType(CONSOLE_VARIABLES.Item("EXIT_ON_ERROR"), String))
    End Get
    Set(ByVal value As Boolean)
      SetVariable("EXIT_ON_ERROR", value.ToString.ToLower)
    End Set
  End Property

  ''' <summary>
  ''' Writes the message in error colours and then restores the normal colours. When ErrorMode is
  ''' on, it also empties CONSOLE_QUEUE unless clearEngine_ is False, and it ends the process with
  ''' exit code 1 if ExitOnError is set too.
  ''' </summary>
  Public Shared Sub ConsoleError(ByVal msg_ As String, Optional ByVal clearEngine_ As Boolean = True)

    ErrorStyle()
    ConsoleWrite(msg_)
    NormalStyle()

    If clearEngine_ And ErrorMode Then
      CONSOLE_QUEUE.Clear()
    End If

    If ErrorMode And ExitOnError Then
      System.Environment.Exit(1)
    End If

  End Sub

  ''' <summary>
  ''' Always writes to the console. The line also goes to the log file unless skipLog_ is set or
  ''' LogFile is empty.
  ''' </summary>
  Public Shared Sub ConsoleWrite(ByVal msg_ As String, Optional ByVal skipLog_ As Boolean = False)

    Console.WriteLine(msg_)

    If LogFile <> "" And Not skipLog_ Then

      Dim logPath = LogFile

      If Not logPath.Contains("\") Then
        ' For example, LogFile "run.log" with CurrentDirectory "c:\work" gives "c:\work\run.log".
        logPath = CurrentDirectory & "\" & logPath
      End If


      Dim f As New IO.FileInfo(logPath)
      If Not f.Exists Then
        f.Create.Close()
      End If

      Try

        Using fs = f.OpenWrite()

          ' OpenWrite starts at position 0, so the position is moved to the end to append rather
          ' than overwrite.
          fs.Position = fs.Length
          Dim bytes = System.Text.Encoding.UTF8.GetBytes(msg_ & vbNewLine)
          fs.Write(bytes, 0, bytes.Length)
        End Using

      Catch ex As Exception

      End Try

    End If

  End Sub

  Public Shared Sub ConsoleClear()

    Try
      ' Console.Clear throws when output is redirected, so failures are ignored.
      System.Console.Clear()
    Catch ex As Exception

    End Try

  End Sub

  Public Shared Sub NormalStyle()
    Console.BackgroundColor = ConsoleColor.DarkBlue
    Console.ForegroundColor = ConsoleColor.White
  End Sub

  Public Shared Sub LogStyle()
    Console.ForegroundColor = ConsoleColor.DarkYellow
    Console.BackgroundColor = ConsoleColor.Black
  End Sub

  Public Shared Sub ErrorStyle()
    Console.ForegroundColor = ConsoleColor.Red
    Console.BackgroundColor = ConsoleColor.Black
  End Sub

  ''' <summary>
  ''' Names are upper-cased before storing. Both stores drop an old entry first so they stay in
  ''' step. Passing Nothing as value_ deletes the variable.
  ''' </summary>
  Public Shared Sub SetVariable(ByVal name_ As String, ByVal value_ As String)
    name_ = name_.ToUpper
    If CONSOLE_VARIABLES.Contains(name_) Then
      CONSOLE_VARIABLES.Remove(name_)
      CONSOLE_VARIABLE_NAMES.Remove(name_)
    End If
    If value_ IsNot Nothing Then
      CONSOLE_VARIABLES.Add(value_, name_)
      CONSOLE_VARIABLE_NAMES.Add(name_)
    End If
  End Sub

  ''' <summary>
  ''' Throws when the variable is missing or set to an empty string.
  ''' </summary>
  Public Shared Sub CheckVariable(ByVal name_ As String)

    If Not CONSOLE_VARIABLES.Contains(name_) Then
      Throw New Exception("Please set a value for the " & name_ & " variable")
    End If
    If CONSOLE_VARIABLES(name_) = "" Then
      Throw New Exception("Please set a value for the " & name_ & " variable")
    End If

  End Sub

  ''' <summary>
  ''' Returns False, printing an error only when displayErr_ is set, if the directory does not
  ''' exist. On success it stores the path, prints it and lists the scripts found there.
  ''' </summary>
  Public Shared Function ChangeDirectory(ByVal dir_ As String, Optional ByVal displayErr_ As Boolean = False) As Boolean

    Dim d As New IO.DirectoryInfo(dir_)

    If Not d.Exists Then
      If displayErr_ Then
        ConsoleError("Directory " & dir_ & " does not exist.")
      End If
      Return False
    End If
    CurrentDirectory = dir_
    ' The trailing backslash is removed so ConsoleWrite does not build a doubled separator
    ' before the file name; a drive root such as C:\ keeps it.
    If CurrentDirectory.EndsWith("\") And d.Parent IsNot Nothing Then
      CurrentDirectory = CurrentDirectory.Substring(0, CurrentDirectory.Length - 1)
    End If
    ConsoleWrite("Current Directory: " & CurrentDirectory)
    ConsoleWrite("")
    LoadScripts()

    Return True

  End Function

  Private Shared Sub LoadScripts()

    Dim d As New IO.DirectoryInfo(CurrentDirectory)
    If Not d.Exists Then
      Exit Sub
    End If
    ' Prints a fixed-width header whose columns match the padding used in LoadScript.
    ConsoleWrite("CommandType".PadRight(15, " "c) & "Name".PadRight(20, " "c) & "Comments".PadRight(20, " "c))
    ConsoleWrite("-----------".PadRight(15, " "c) & "----".PadRight(20, " "c) & "-------".PadRight(20, " "c))

    ' Three separate passes group the listing as applets, then JavaScript, then SQL files.
    For Each f In d.GetFiles
      If f.Extension.ToLower = ".app" Then
        LoadScript(f)
      End If
    Next
    For Each f In d.GetFiles
      If f.Extension.ToLower = ".js" Then
        LoadScript(f)
      End If
    Next
    For Each f In d.GetFiles
      If f.Extension.ToLower = ".sql" Then
        LoadScript(f)
      End If
    Next

    ConsoleWrite("")

  End Sub

  ''' <summary>
  ''' The type label comes from the extension, with "Applet" for anything that is not .js or .sql. A
  ''' first line starting with // or -- becomes the comment column.
  ''' </summary>
  Private Shared Sub LoadScript(ByVal file_ As IO.FileInfo)

    Dim root = "Applet"

    If file_.Extension.ToLower = ".js" Then
      root = "JavaScript"
    End If
    If file_.Extension.ToLower = ".sql" Then
      root = "SQL"
    End If


    Dim comment As String = ""

    Try

      Dim sr As IO.StreamReader = file_.OpenText()
      Dim line As String = If(sr.ReadLine(), "")
      If line.StartsWith("//") Or line.StartsWith("--") Then
        comment = line.Replace("//", "").Replace("--", "")
      End If
      sr.Close()

    Catch ex As Exception

    End Try

    Dim name = file_.Name.Replace(file_.Extension, "")

    ' Long names are cut to 16 characters plus "...", so a 20-character name shows as 19
    ' characters and still fits the 20-wide column.
    If name.Length > 16 Then
      name = name.Substring(0, 16) & "..."
    End If
    If comment.Length > 40 Then
      comment = comment.Substring(0, 40) & "..."
    End If

    ConsoleWrite(root.PadRight(15, " "c) & name.PadRight(20, " "c) & comment)

  End Sub

  ''' <summary>
  ''' Replaces each {NAME} token with that variable's value; for example, with CURR_DIR set to
  ''' "c:\work", "dir {CURR_DIR}" becomes "dir c:\work". Names are upper-case, so tokens must be
  ''' too.
  ''' </summary>
  Public Shared Sub ApplyVariables(ByRef input_ As String)

    For Each s As String In CONSOLE_VARIABLE_NAMES

      input_ = input_.Replace("{" & s & "}", CONSOLE_VARIABLES(s))

    Next

  End Sub

  ''' <summary>
  ''' Splits on spaces outside double quotes; for example, run "my file.js" x gives run, my file.js
  ''' and x. Runs of spaces add no empty entries.
  ''' </summary>
  Public Shared Function CreateArgs(ByVal commandLine As String) As String()
    Dim input As New System.Text.StringBuilder(commandLine)
    Dim inQuotes = False
    For i As Integer = 0 To input.Length - 1
      If input.Chars(i).Equals(""""c) Then
        inQuotes = (Not inQuotes)
      End If
      If input.Chars(i).Equals(" "c) AndAlso (Not inQuotes) Then
        ' A line feed marks a split point; spaces inside quotes are left as they are.
        input.Chars(i) = vbLf
      End If
    Next
    Dim args = input.ToString().Split(New Char() {vbLf}, StringSplitOptions.RemoveEmptyEntries)
    For i As Integer = 0 To args.Length - 1
      args(i) = ClearQuotes(args(i))
    Next
    Return args
  End Function

  ''' <summary>
  ''' args_(0) holds the command itself, so count_ excludes it; a count_ of 2 needs 3 entries.
  ''' </summary>
  Public Shared Sub CheckArgs(ByVal args_ As String(), ByVal count_ As Integer)

    If args_.Length - 1 <> count_ Then
      Throw New Exception("Invalid argument count. Expecting " & count_.ToString & " arguments.")
    End If

  End Sub

  ''' <summary>
  ''' Removes every double quote but keeps one from each doubled pair, so "x" becomes x and ab""c
  ''' becomes ab"c.
  ''' </summary>
  Private Shared Function ClearQuotes(ByVal stringWithQuotes As String) As String
    Dim firstQuote = stringWithQuotes.IndexOf(""""c)
    If firstQuote = -1 Then
      Return stringWithQuotes
    End If
    Dim input As New System.Text.StringBuilder(stringWithQuotes)
    Dim i As Integer = firstQuote
    While i < input.Length
      If input.Chars(i).Equals(""""c) Then
        If i <> input.Length - 1 Then
          If input.Chars(i + 1).Equals(""""c) Then
            ' On a doubled quote the second one is removed, and the index then moves past the kept
            ' one.
            i += 1
          End If
        End If
        input.Remove(i, 1)
        i -= 1
      End If
      i += 1
    End While
    Return input.ToString()
  End Function


End Class

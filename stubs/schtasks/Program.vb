' Stand-in for Windows' schtasks.exe (the Task Scheduler's command line), which FormSettings and
' WinApiGateway run. It schedules nothing: it keeps each task's name and whether it is enabled in
' a file, one "True|False<Tab>name" line per task, and answers /Create, /Change, /Query and /Delete
' with Windows' messages and exit codes (0 success, 1 failure).

Module Program

    ''' <summary>
    ''' The tasks file, in the user's application-data folder.
    ''' </summary>
    ReadOnly TasksFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "schtasks", "tasks.txt")

    Function Main(args As String()) As Integer
        Dim tasks = LoadTasks()
        Dim name = If(GetOption(args, "/TN"), "").TrimStart("\"c)
        Dim command = If(args.Length > 0, args(0).ToUpperInvariant(), "")

        ' A missing /TN is a syntax error in this stub, whereas Windows' schtasks /Query without
        ' /TN lists every task.
        If name = "" OrElse Not {"/CREATE", "/CHANGE", "/QUERY", "/DELETE"}.Contains(command) Then
            Console.Error.WriteLine("ERROR: Invalid syntax.")
            Return 1
        End If
        If command = "/CREATE" Then
            Dim xmlFile = GetOption(args, "/XML")
            If tasks.ContainsKey(name) AndAlso Not HasSwitch(args, "/F") Then
                Console.Error.WriteLine("ERROR: Cannot create a file when that file already exists.")
                Return 1
            End If
            If xmlFile IsNot Nothing AndAlso Not File.Exists(xmlFile) Then
                Console.Error.WriteLine("ERROR: The system cannot find the file specified.")
                Return 1
            End If
            ' A task is enabled unless its definition's Settings/Enabled says false.
            Dim enabled As String = Nothing
            If xmlFile IsNot Nothing Then
                Dim definition As New Xml.XmlDocument
                definition.Load(xmlFile)
                enabled = definition.SelectSingleNode("//*[local-name()='Settings']/*[local-name()='Enabled']")?.InnerText
            End If
            ' Without /XML this stub creates the task from /TN alone, while Windows' schtasks then
            ' requires at least /SC and /TR.
            tasks(name) = Not String.Equals(enabled, "false", StringComparison.OrdinalIgnoreCase)
            SaveTasks(tasks)
            Console.WriteLine($"SUCCESS: The scheduled task ""{name}"" has successfully been created.")
            Return 0
        End If
        If Not tasks.ContainsKey(name) Then
            Console.Error.WriteLine("ERROR: The system cannot find the file specified.")
            Return 1
        End If
        Select Case command
            Case "/CHANGE"
                ' This stub accepts /Change only with exactly one of /ENABLE and /DISABLE, whereas
                ' Windows' schtasks also changes other parameters such as /TR.
                If HasSwitch(args, "/ENABLE") = HasSwitch(args, "/DISABLE") Then
                    Console.Error.WriteLine("ERROR: Invalid syntax.")
                    Return 1
                End If
                tasks(name) = HasSwitch(args, "/ENABLE")
                SaveTasks(tasks)
                Console.WriteLine($"SUCCESS: The parameters of scheduled task ""{name}"" have been changed.")
            Case "/QUERY"
                ' Windows' table (the default) or, with /FO LIST, its list.
                Dim storedName = tasks.Keys.First(Function(k) tasks.Comparer.Equals(k, name))
                Dim status = If(tasks(name), "Ready", "Disabled")
                Console.WriteLine()
                Console.WriteLine("Folder: \")
                If String.Equals(GetOption(args, "/FO"), "LIST", StringComparison.OrdinalIgnoreCase) Then
                    Console.WriteLine("{0,-38}{1}", "HostName:", Environment.MachineName)
                    Console.WriteLine("{0,-38}\{1}", "TaskName:", storedName)
                    Console.WriteLine("{0,-38}{1}", "Next Run Time:", "N/A")
                    Console.WriteLine("{0,-38}{1}", "Status:", status)
                    Console.WriteLine("{0,-38}{1}", "Logon Mode:", "Interactive only")
                Else
                    Console.WriteLine("{0,-40} {1,-22} {2,-15}", "TaskName", "Next Run Time", "Status")
                    Console.WriteLine("{0} {1} {2}", New String("="c, 40), New String("="c, 22), New String("="c, 15))
                    Console.WriteLine("{0,-40} {1,-22} {2,-15}", storedName, "N/A", status)
                End If
            Case "/DELETE"
                ' Deletion happens at once here, while Windows' schtasks asks for confirmation
                ' unless /F is given.
                tasks.Remove(name)
                SaveTasks(tasks)
                Console.WriteLine($"SUCCESS: The scheduled task ""{name}"" was successfully deleted.")
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' The argument after the option name (matched ignoring case), or Nothing.
    ''' </summary>
    Function GetOption(args As String(), optionName As String) As String
        Dim i = Array.FindIndex(args, Function(a) a.Equals(optionName, StringComparison.OrdinalIgnoreCase))
        Return If(i >= 0 AndAlso i + 1 < args.Length, args(i + 1), Nothing)
    End Function

    Function HasSwitch(args As String(), switchName As String) As Boolean
        Return args.Any(Function(a) a.Equals(switchName, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Task names compare ignoring case, as Windows does.
    ''' </summary>
    Function LoadTasks() As Dictionary(Of String, Boolean)
        Dim tasks As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        If File.Exists(TasksFile) Then
            For Each line In File.ReadAllLines(TasksFile)
                Dim parts = line.Split(New Char() {ControlChars.Tab}, 2)
                If parts.Length = 2 Then tasks(parts(1)) = Boolean.Parse(parts(0))
            Next
        End If
        Return tasks
    End Function

    Sub SaveTasks(tasks As Dictionary(Of String, Boolean))
        Directory.CreateDirectory(Path.GetDirectoryName(TasksFile))
        File.WriteAllLines(TasksFile, tasks.Select(Function(t) $"{t.Value}{ControlChars.Tab}{t.Key}"))
    End Sub

End Module

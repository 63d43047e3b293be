' Stand-in for Visual Studio: the command line. VisualStudio.exe <add-in>.AddIn <solution>.sln action...
Public Module Program
    Public Function Main(Args As String()) As Integer
        If Args.Length < 2 Then
            Console.WriteLine("usage: VisualStudio.exe <add-in>.AddIn <solution>.sln|- [select:P1,P2] [menus] [run:Command] [build|clean|deploy:Configuration[,...]] [open:File] [options] [unload] ...")
            Return 2
        End If
        Dim Studio As New Studio(Args(0), If(Args(1) = "-", Nothing, Args(1)))
        Studio.Connect()
        Console.WriteLine("loaded " & Studio.AddIn.Name)
        For Each Action In Args.Skip(2)
            Dim Name = Action.Split(":"c)(0), Value = Action.Substring(Name.Length).TrimStart(":"c)
            Console.WriteLine("> " & Action)
            Select Case Name
                Case "select"
                    Studio.SelectProjects(Value.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries))
                Case "menus"
                    Studio.Menus().ForEach(AddressOf Console.WriteLine)
                Case "run"
                    If Not Studio.Click(Value) Then Console.WriteLine("the command " & Value & " is not available")
                Case "build", "clean", "deploy"
                    Studio.Build(CType([Enum].Parse(GetType(EnvDTE.vsBuildAction), "vsBuildAction" & Name, True), EnvDTE.vsBuildAction), Value.Split(","c))
                Case "open"
                    Studio.Open(Value)
                Case "options"
                    ' The options action always opens one fixed category and subcategory page,
                    ' whereas Visual Studio's Tools > Options dialog lists every registered page
                    ' and lets the user choose one.
                    Windows.Forms.Application.Run(New OptionsDialog(Studio, "Version Number Generator", "General"))
                Case "unload"
                    Studio.Disconnect(Extensibility.ext_DisconnectMode.ext_dm_HostShutdown)
                    Console.WriteLine("commands left: " & String.Join(", ", Studio.Dte.Commands.Select(Function(c) c.Name)))
                Case Else
                    Console.WriteLine("unknown action " & Action)
                    Return 2
            End Select
        Next
        Return 0
    End Function
End Module

' Stand-in for the Rhino 7 program (not to be had here): a console host that makes a document, loads
' the built plug-in and runs each line of standard input as a command line.
Module Program
    Function Main(args As String()) As Integer
        If args.Length <> 1 Then
            Console.Error.WriteLine("usage: mono RhinoHost.exe path/to/MarineWeightSchedule.dll < command-lines")
            Return 2
        End If
        ' Rhino is a native program, so a plug-in sees no managed entry assembly; a second
        ' application domain gives it the same view.
        Dim domain = AppDomain.CreateDomain("Rhino", Nothing, AppDomain.CurrentDomain.SetupInformation)
        domain.SetData("PlugIn", IO.Path.GetFullPath(args(0)))
        domain.DoCallBack(AddressOf Run)
        Return 0
    End Function

    Sub Run()
        Rhino.RhinoDoc.ActiveDoc = Rhino.RhinoDoc.CreateHeadless(Nothing)
        Rhino.RhinoApp.LoadPlugIn(CStr(AppDomain.CurrentDomain.GetData("PlugIn")))
        Dim line = Console.ReadLine()
        While line IsNot Nothing
            Rhino.RhinoApp.RunScript(line, True)
            line = Console.ReadLine()
        End While
    End Sub
End Module

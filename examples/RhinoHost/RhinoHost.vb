' Plays Rhino's part: loads the plug-in assembly named on the command line, creates its plug-in
' class, loads it and, when the load succeeded, shuts it down.
Imports System.Reflection
Imports Rhino.PlugIns

Module RhinoHost
    Function Main(args As String()) As Integer
        Dim PlugInType As Type = Assembly.LoadFrom(args(0)).GetTypes().First(Function(t) t.IsSubclassOf(GetType(PlugIn)) AndAlso Not t.IsAbstract)
        Dim LoadedPlugIn As PlugIn = CType(Activator.CreateInstance(PlugInType), PlugIn)
        Dim ErrorMessage As String = ""
        Dim Result As LoadReturnCode = PlugIn.LoadPlugIn(LoadedPlugIn, ErrorMessage)
        Console.WriteLine("{0} load: {1} {2}", PlugInType.Name, Result, ErrorMessage)
        If Result <> LoadReturnCode.Success Then Return 1
        PlugIn.ShutdownPlugIn(LoadedPlugIn)
        Console.WriteLine("{0} shut down.", PlugInType.Name)
        Return 0
    End Function
End Module

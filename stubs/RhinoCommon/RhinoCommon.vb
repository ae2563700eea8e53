' A stand-in for RhinoCommon, the API of the Rhino host program, which can't be had here.
' It holds only what the plug-in calls, and the one way a host loads and shuts down a plug-in.
Imports System.Runtime.InteropServices

Namespace Global.Rhino
    Public NotInheritable Class RhinoApp
        ''' <summary>Rhino's command line is the console here.</summary>
        Public Shared Sub Write(message As String)
            Console.Write(message)
        End Sub
        Public Shared Sub WriteLine(message As String)
            Console.WriteLine(message)
        End Sub
    End Class
End Namespace

Namespace Global.Rhino.PlugIns
    Public Enum PlugInLoadTime
        WhenNeededIgnoreDockingBars
    End Enum

    Public Enum LoadReturnCode
        Success
        ErrorNoDialog
    End Enum

    Public MustInherit Class PlugIn
        ''' <summary>The Guid attribute of the plug-in's assembly.</summary>
        Public ReadOnly Property Id As Guid
            Get
                Dim Attribute As GuidAttribute = CType(System.Attribute.GetCustomAttribute(Me.GetType().Assembly, GetType(GuidAttribute)), GuidAttribute)
                Return If(Attribute Is Nothing, Guid.Empty, New Guid(Attribute.Value))
            End Get
        End Property

        Public MustOverride ReadOnly Property LoadTime As PlugInLoadTime

        Protected Overridable Function OnLoad(ByRef errorMessage As String) As LoadReturnCode
            Return LoadReturnCode.Success
        End Function

        Protected Overridable Sub OnShutdown()
        End Sub

        ''' <summary>The host's part: loads a plug-in it has created.</summary>
        Public Shared Function LoadPlugIn(plugIn As PlugIn, ByRef errorMessage As String) As LoadReturnCode
            Return plugIn.OnLoad(errorMessage)
        End Function

        ''' <summary>The host's part: shuts down a plug-in that loaded.</summary>
        Public Shared Sub ShutdownPlugIn(plugIn As PlugIn)
            plugIn.OnShutdown()
        End Sub
    End Class
End Namespace

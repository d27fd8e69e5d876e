' Stand-in for MicroStation (a CAD system that is not on these machines): the part of its
' Bentley.MicroStation API that the add-in calls, so that the add-in runs in the host stand-in
' (Host.vb). It is not MicroStation.
Imports System.Collections.Generic

Namespace Bentley.MicroStation

    <AttributeUsage(AttributeTargets.Class)>
    Public Class AddInAttribute
        Inherits Attribute
        Public Property MdlTaskID As String
        ''' <summary>The manifest name of the add-in's key-in table.</summary>
        Public Property KeyinTree As String
    End Class

    Public MustInherit Class AddIn
        Friend Shared ReadOnly Loaded As New List(Of AddIn)

        Public Delegate Sub NewDesignFileEventHandler(sender As Object, e As NewDesignFileEventArgs)
        Public Event NewDesignFileEvent As NewDesignFileEventHandler

        Protected Sub New(mdlDesc As IntPtr)
            Loaded.Add(Me)
        End Sub

        Protected Overridable Sub OnUnloading(eventArgs As UnloadingEventArgs)
        End Sub

        Protected MustOverride Function Run(commandLine As String()) As Integer

        Friend Function Start(commandLine As String()) As Integer
            Return Run(commandLine)
        End Function

        Friend Sub Unload()
            OnUnloading(New UnloadingEventArgs)
        End Sub

        Friend Sub RaiseNewDesignFile(whenCode As NewDesignFileEventArgs.When)
            RaiseEvent NewDesignFileEvent(Me, New NewDesignFileEventArgs With {.WhenCode = whenCode})
        End Sub

        Public Class UnloadingEventArgs
            Inherits EventArgs
        End Class

        Public Class NewDesignFileEventArgs
            Inherits EventArgs
            Public Enum [When]
                BeforeClose
                AfterOpen
            End Enum
            Public Property WhenCode As [When]
        End Class
    End Class

    Public NotInheritable Class Application
        Public Shared ReadOnly Property MessageCenter As New MessageCenterClass

        Public Class MessageCenterClass
            ''' <summary>
            ''' openAlertDialog is ignored and both texts go to the console in this stub.
            ''' MicroStation shows them in its message center and opens an alert dialog when
            ''' openAlertDialog is True.
            ''' </summary>
            Public Sub ShowInfoMessage(brief As String, detailed As String, openAlertDialog As Boolean)
                Console.WriteLine("Info: " & brief & " | " & detailed)
            End Sub
        End Class
    End Class

End Namespace

Namespace Bentley.MicroStation.InteropServices
    Public NotInheritable Class Utilities
        ''' <summary>The host's application object.</summary>
        Public Shared ReadOnly Property ComApp As Bentley.Interop.MicroStationDGN.Application
            Get
                Return Bentley.Interop.MicroStationDGN.Application.Current
            End Get
        End Property
    End Class
End Namespace

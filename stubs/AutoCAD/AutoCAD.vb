' A plain stand-in for AutoCAD, the host program that this plug-in runs in; AutoCAD itself can't be had
' here. It holds only the members that the plug-in calls, and a command line that does the host's part:
' load the plug-in as NETLOAD does, Initialize, run typed commands, Terminate at QUIT or end of input.

Imports System.Reflection

Namespace Runtime
    ''' <summary>
    ''' Finds commands by a case-insensitive lookup of each CommandMethod global name, where a later
    ''' duplicate replaces an earlier one, and runs each command on a new instance of the type that
    ''' declares it.
    ''' </summary>
    Public Enum CommandFlags
        Session
    End Enum

    <AttributeUsage(AttributeTargets.Method)>
    Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute

        Public ReadOnly Property GlobalName As String

        Public Sub New(globalName As String, flags As CommandFlags)
            Me.GlobalName = globalName
        End Sub
    End Class

    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface
End Namespace

Namespace EditorInput
    Public Class Editor
        Public Sub WriteMessage(message As String)
            Console.Write(message)
        End Sub

        ''' <summary>
        ''' This stub returns the typed line itself, or Nothing at end of input, unlike AutoCAD,
        ''' whose GetString returns a PromptResult.
        ''' </summary>
        Public Function GetString(prompt As String) As String
            Console.Write(prompt)
            Return Console.ReadLine()
        End Function
    End Class
End Namespace

Namespace ApplicationServices
    Public Class Document
        Public ReadOnly Property Editor As New EditorInput.Editor
    End Class

    Public Class DocumentCollection
        Public ReadOnly Property MdiActiveDocument As New Document
    End Class

    Namespace Core
        Public NotInheritable Class Application
            Public Shared ReadOnly Property DocumentManager As New DocumentCollection
        End Class
    End Namespace
End Namespace

Namespace DatabaseServices
    Public Class HostApplicationServices
        Public Shared ReadOnly Property Current As New HostApplicationServices
        ''' <summary>The product's key under HKEY_CURRENT_USER.</summary>
        Public ReadOnly Property UserRegistryProductRootKey As String = "Software\Autodesk\AutoCAD\R24.3\ACAD-7101:409"
    End Class
End Namespace

''' <summary>The host's part: mono AutoCAD.exe path\to\plug-in.dll</summary>
Module Host
    Sub Main(args As String())
        Dim plugIn As Assembly = Assembly.LoadFrom(args(0))
        Dim applications As New List(Of Runtime.IExtensionApplication)
        Dim commands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
        For Each type In plugIn.GetTypes()
            If GetType(Runtime.IExtensionApplication).IsAssignableFrom(type) Then
                applications.Add(CType(Activator.CreateInstance(type), Runtime.IExtensionApplication))
            End If
            For Each method In type.GetMethods()
                Dim command = method.GetCustomAttribute(Of Runtime.CommandMethodAttribute)()
                If command IsNot Nothing Then commands(command.GlobalName) = method
            Next
        Next
        For Each application In applications
            application.Initialize()
        Next

        Do
            Console.Write(vbLf & "Command: ")
            Dim name = Console.ReadLine()?.Trim()
            If name Is Nothing OrElse name.Equals("QUIT", StringComparison.OrdinalIgnoreCase) Then Exit Do
            Dim method As MethodInfo = Nothing
            If commands.TryGetValue(name, method) Then
                method.Invoke(Activator.CreateInstance(method.DeclaringType), Nothing)
            ElseIf name <> "" Then
                Console.Write("Unknown command """ & name.ToUpper() & """.")
            End If
        Loop

        For Each application In applications
            application.Terminate()
        Next
        Console.WriteLine()
    End Sub
End Module

' Runs the same SURESAVE_ cleanup of AutoCAD's Recent File List as the interactive command, but
' silently, when the extension is shut down. Initialize only prints a load message. Terminate
' reads the OnClean switch, copies File1 onward into a dictionary, and calls delN for each match.
' It lowers each index by the matches already removed, because delN renumbers every later entry
' down by one. Option Compare Text makes the pattern and the "1" check case-insensitive.
Option Compare Text

Imports System

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports ac = Autodesk.AutoCAD
Imports ad = Autodesk.AutoCAD.DatabaseServices
Imports ag = Autodesk.AutoCAD.Geometry
Imports ae = Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports System.Runtime.InteropServices
Imports System.Configuration.Assemblies

Public Class Initialization
    Implements ac.Runtime.IExtensionApplication


    Public Sub Initialize() Implements ac.Runtime.IExtensionApplication.Initialize
        Dim ed As ae.Editor
        ed = Core.Application.DocumentManager.MdiActiveDocument.Editor
        ed.WriteMessage("SureSave Cleaner loaded")
    End Sub

    ''' <summary>
    ''' AutoCAD calls this when the extension is unloaded at shutdown; unlike the Test command it
    ''' never prompts, so the cleanup runs unattended.
    ''' </summary>
    Public Sub Terminate() Implements ac.Runtime.IExtensionApplication.Terminate
        Dim bSsOnExit As Boolean = False
        Try
            ' If SOFTWARE\RaldeRio is missing, OpenSubKey returns Nothing and CreateSubKey throws,
            ' so the empty Catch leaves cleanup off.
            Dim raldeRioKey As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\RaldeRio", True)
            Dim sureSaveKey As RegistryKey = raldeRioKey.CreateSubKey("SureSave")
            ' Only "1" enables cleanup; anything else leaves the list untouched.
            bSsOnExit = (sureSaveKey.GetValue("OnClean") = "1")
        Catch
        End Try
        If bSsOnExit = True Then
            Console.WriteLine("Cleaning up...")

            Dim productKey As RegistryKey = Registry.CurrentUser.OpenSubKey(HostApplicationServices.Current.UserRegistryProductRootKey, True)
            Dim recentFilesKey As RegistryKey = productKey.CreateSubKey("Recent File List")

            Dim i As Integer = 1
            Dim deleted As Integer = 0
            'cHANGE TO DICTIONARY  BECAUSE SOMETIMES A FILE CAN BE DELTED AND THE KEY REMAINS, AND THE SEARCHHS HIT A EMPTY ENTRY
            Dim dict As New Dictionary(Of Integer, String)

            ' The copy stops at the first missing FileN, so later entries are not examined.
            Dim oldVal = recentFilesKey.GetValue("File" & i)
            While oldVal IsNot Nothing
                dict.Add(i, CStr(oldVal))
                i += 1 ' count file # till EOF
                oldVal = recentFilesKey.GetValue("File" & i)
            End While

            For Each kvp In dict
                If kvp.Value Like "*\*SURESAVE_*.DWG" Then
                    ' With File1 to File3 where File1 and File3 match, delN(1) moves File2 to 1
                    ' and File3 to 2, making deleted 1; then 3 - 1 gives 2, now the last slot, so
                    ' only its values are removed.
                    If delN(kvp.Key - deleted) = True Then deleted += 1
                End If
            Next

        End If
    End Sub

    ''' <summary>
    ''' Deletes entry i by shifting every higher File, Class, FileTime and FilePinned value down one
    ''' number and then removing the top slot, which is left duplicated.
    ''' </summary>
    Function delN(ByVal i) As Boolean
        Dim j = i
        Dim oldValue
        Dim keyexists As Boolean

        Dim productKey As RegistryKey = Registry.CurrentUser.OpenSubKey(HostApplicationServices.Current.UserRegistryProductRootKey, True)
        Dim recentFilesKey As RegistryKey = productKey.CreateSubKey("Recent File List")

        oldValue = recentFilesKey.GetValue("File" & j + 1)

        keyexists = True

        ' When a source slot lacks Class, FileTime or FilePinned, the matching value below is
        ' deleted so stale data doesn't stay attached to the moved file.
        Do While oldValue IsNot Nothing
            j += 1
            recentFilesKey.SetValue("File" & j - 1, oldValue)
            oldValue = recentFilesKey.GetValue("Class" & j)
            If oldValue IsNot Nothing Then recentFilesKey.SetValue("Class" & j - 1, oldValue) Else recentFilesKey.DeleteValue("Class" & j - 1, False)
            oldValue = recentFilesKey.GetValue("FileTime" & j)
            If oldValue IsNot Nothing Then recentFilesKey.SetValue("FileTime" & j - 1, oldValue) Else recentFilesKey.DeleteValue("FileTime" & j - 1, False)
            oldValue = recentFilesKey.GetValue("FilePinned" & j)
            If oldValue IsNot Nothing Then recentFilesKey.SetValue("FilePinned" & j - 1, oldValue, Microsoft.Win32.RegistryValueKind.DWord) Else recentFilesKey.DeleteValue("FilePinned" & j - 1, False)

            oldValue = recentFilesKey.GetValue("File" & j + 1)
        Loop
        Try
            ' A missing File j is ignored here rather than reported.
            recentFilesKey.DeleteValue("File" & j)
        Catch
        End Try
        ' DeleteValue throws when the value is missing; with False it doesn't, so each of these is tried.
        Try
            recentFilesKey.DeleteValue("Class" & j, False)
            recentFilesKey.DeleteValue("FileTime" & j, False)
            recentFilesKey.DeleteValue("FilePinned" & j, False)
        Catch
        End Try
        recentFilesKey.Close()
        productKey.Close()
        Return keyexists
    End Function

End Class

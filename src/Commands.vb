' Removes entries whose path contains SURESAVE_ and ends in .DWG from AutoCAD's Recent File List
' in the current user's registry, but only when the OnClean value under SOFTWARE\RaldeRio\SureSave
' is "1". Test first copies File1, File2 and so on into a dictionary, then calls delN for each
' match. delN closes the gap by moving every later entry down one number. The index passed to delN
' is therefore reduced by the matches already removed. Each step prints its state and waits for
' ENTER. Option Compare Text makes the Like test and the "1" check ignore case.
Option Compare Text

Imports System
Imports System.Text
Imports Autodesk.AutoCAD.DatabaseServices
Imports ac = Autodesk.AutoCAD.DatabaseServices
Imports ag = Autodesk.AutoCAD.Geometry
Imports ae = Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports System.Collections.Generic
Imports Autodesk.AutoCAD.ApplicationServices
Imports System.Configuration.Assemblies

Public Class Commands

    <CommandMethod("SureSaveCleanTest", CommandFlags.Session)>
    Public Sub Test()

        Dim bSsOnExit As Boolean = False
        Dim ed As ae.Editor = Core.Application.DocumentManager.MdiActiveDocument.Editor
        Try
            Dim raldeRioKey As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\RaldeRio", True)
            Dim sureSaveKey As RegistryKey = raldeRioKey.CreateSubKey("SureSave")
            ' Only a value equal to "1" turns cleanup on; any other value, or a failure while
            ' opening the keys, leaves bSsOnExit False.
            bSsOnExit = (sureSaveKey.GetValue("OnClean") = "1")
            ed.WriteMessage("OnClean = " & sureSaveKey.GetValue("OnClean"))
            ed.GetString(" press ENTER")
        Catch
            ' Shown when SOFTWARE\RaldeRio is missing: OpenSubKey returns Nothing, so CreateSubKey
            ' throws.
            ed.WriteMessage("Registry not set")
            ed.GetString(" press ENTER")
        End Try
        If bSsOnExit = True Then
            ed.WriteMessage("Cleaning up...")

            Dim productKey As RegistryKey = Registry.CurrentUser.OpenSubKey(HostApplicationServices.Current.UserRegistryProductRootKey, True)
            Dim recentFilesKey As RegistryKey = productKey.CreateSubKey("Recent File List")

            Dim i As Integer = 1
            Dim deleted As Integer = 0

            'cHANGE TO DICTIONARY  BECAUSE SOMETIMES A FILE CAN BE DELTED AND THE KEY REMAINS, AND THE SEARCHHS HIT A EMPTY ENTRY

            Dim dict As New Dictionary(Of Integer, String)

            ' Numbering starts at File1 and stops at the first missing number, so entries after a
            ' gap are never read or cleaned.
            Dim oldVal = recentFilesKey.GetValue("File" & i)
            While oldVal IsNot Nothing
                dict.Add(i, CStr(oldVal))
                i += 1 ' count file # till EOF
                oldVal = recentFilesKey.GetValue("File" & i)
            End While

            For Each kvp In dict
                ed.WriteMessage(" testing: " & kvp.Key & "=" & kvp.Value)
                ' Needs a backslash, later SURESAVE_, and a .DWG ending, in any case:
                ' C:\Temp\SureSave_a.dwg matches, but a bare SureSave_a.dwg with no folder does
                ' not.
                If kvp.Value Like "*\*SURESAVE_*.DWG" Then
                    ed.WriteMessage(" *MATCH* ")
                    ed.GetString(" press ENTER")
                    ' With File1 to File4 where File2 and File3 match, delN(2) moves File3 to 2
                    ' and File4 to 3 and drops 4, making deleted 1; the old File3 now sits at 2,
                    ' which is what 3 - 1 reaches.
                    If delN(kvp.Key - deleted) = True Then deleted += 1
                End If
            Next

        Else
            ed.WriteMessage("SureSave cleaner is off...")
        End If
    End Sub

    ''' <summary>
    ''' Returns keyexists, which is set True and never changed, so every call adds one to the
    ''' caller's count.
    ''' </summary>
    Function delN(ByVal i) As Boolean
        Dim ed As ae.Editor = Core.Application.DocumentManager.MdiActiveDocument.Editor
        Dim oldValue
        Dim keyexists As Boolean
        ed.WriteMessage("Deleting #" & i)
        ed.GetString(" press ENTER")
        Dim j = i

        Dim productKey As RegistryKey = Registry.CurrentUser.OpenSubKey(HostApplicationServices.Current.UserRegistryProductRootKey, True)
        Dim recentFilesKey As RegistryKey = productKey.CreateSubKey("Recent File List")

        ' Concatenation binds looser than addition, so this reads File(i+1); when it is missing, i
        ' is the last entry and only the deletes below run.
        oldValue = recentFilesKey.GetValue("File" & j + 1)
        ed.WriteMessage("oldVal0=" & oldValue)
        ed.GetString(" press ENTER")

        keyexists = True

        ' Class, FileTime and FilePinned move down with their entry; where the source slot has none,
        ' the slot below loses its own. FilePinned is written back as a DWord.
        Do While oldValue IsNot Nothing
            ' j advances first, so each pass copies slot j into j-1 and then probes j+1; when the
            ' loop ends, j is the highest number in the list.
            j += 1
            ed.WriteMessage("setting File" & j - 1 & " to " & oldValue)
            ed.GetString(" press ENTER")
            recentFilesKey.SetValue("File" & j - 1, oldValue)
            oldValue = recentFilesKey.GetValue("Class" & j)
            If oldValue IsNot Nothing Then recentFilesKey.SetValue("Class" & j - 1, oldValue) Else recentFilesKey.DeleteValue("Class" & j - 1, False)
            oldValue = recentFilesKey.GetValue("FileTime" & j)
            If oldValue IsNot Nothing Then recentFilesKey.SetValue("FileTime" & j - 1, oldValue) Else recentFilesKey.DeleteValue("FileTime" & j - 1, False)
            oldValue = recentFilesKey.GetValue("FilePinned" & j)
            If oldValue IsNot Nothing Then recentFilesKey.SetValue("FilePinned" & j - 1, oldValue, Microsoft.Win32.RegistryValueKind.DWord) Else recentFilesKey.DeleteValue("FilePinned" & j - 1, False)

            oldValue = recentFilesKey.GetValue("File" & j + 1)
            ed.WriteMessage("oldVal=" & j + 1 & "=" & oldValue)
            ed.GetString(" press ENTER")
        Loop

        ed.WriteMessage("deleting " & j)
        ed.GetString(" press ENTER")

        Try
            ' Without the False argument DeleteValue throws if File j is missing; that is reported
            ' here rather than ending the command.
            recentFilesKey.DeleteValue("File" & j)
        Catch
            ed.WriteMessage("delete FAILED! " & j)
            ed.GetString(" press ENTER")
        End Try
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

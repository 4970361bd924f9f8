Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports Microsoft.Win32
Imports Xunit

' The registry and the console are shared: no test runs beside another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Checks a plug-in that removes matching entries from the host's recent-file list in the current
''' user's registry and closes the gaps. Each test writes a switch value and a five-entry list, runs
''' Initialize, Terminate or the Test command with the console redirected, and then reads the list
''' back. Dispose deletes both registry keys and restores the output, so no test sees another's
''' state.
''' </summary>
Public Class CleanupTests
    Implements IDisposable

    Private ReadOnly productKey As String = HostApplicationServices.Current.UserRegistryProductRootKey
    Private ReadOnly output As New StringWriter

    ' Two safety copies (other case and folder; the last entry) beside two look-alikes that don't match.
    Private ReadOnly files As String() = {"C:\Work\House.dwg", "C:\Work\Plan_suresave_1.dwg", "C:\Work\SureSave1.dwg",
                                          "X_SURESAVE_3.DWG", "D:\Temp\X_SURESAVE_2.DWG"}
    ''' <summary>
    ''' Slots 2 and 5 hold the safety copies, so entries 3 and 4 shift into slots 2 and 3 and slots
    ''' 4 and 5 must vanish.
    ''' </summary>
    Private ReadOnly cleaned As String() = {"File1=C:\Work\House.dwg", "File2=C:\Work\SureSave1.dwg", "File3=X_SURESAVE_3.DWG"}
    ' The one entry with no Class: it moves down into a safety copy's slot, and stands in every list expected.
    Private Const withoutClass As String = "C:\Work\SureSave1.dwg"

    Public Sub New()
        Console.SetOut(output)
        ' Any prompt reads an empty line instead of waiting, and after 100 reads ReadLine gives
        ' Nothing.
        Console.SetIn(New StringReader(StrDup(100, vbLf)))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' False makes each delete do nothing when the key is already gone, as after a test that
        ' deleted it itself.
        Registry.CurrentUser.DeleteSubKeyTree("SOFTWARE\RaldeRio", False)
        Registry.CurrentUser.DeleteSubKeyTree(productKey, False)
        Console.SetOut(New StreamWriter(Console.OpenStandardOutput()) With {.AutoFlush = True})
    End Sub

    ''' <summary>Puts the switch (Nothing: no SOFTWARE\RaldeRio) and the list, each entry with Class (but one), FileTime and FilePinned.</summary>
    Private Sub SetUp(onClean As String)
        If onClean IsNot Nothing Then Registry.CurrentUser.CreateSubKey("SOFTWARE\RaldeRio\SureSave").SetValue("OnClean", onClean)
        Dim list = Registry.CurrentUser.CreateSubKey(productKey & "\Recent File List")
        For k = 1 To files.Length
            list.SetValue("File" & k, files(k - 1))
            If files(k - 1) <> withoutClass Then list.SetValue("Class" & k, "Class of " & files(k - 1))
            list.SetValue("FileTime" & k, "Time of " & files(k - 1))
            ' Each path length differs (17, 27, 21, 16, 24), so a pin value left in the wrong slot
            ' after a move fails in AssertList.
            list.SetValue("FilePinned" & k, files(k - 1).Length, RegistryValueKind.DWord)
        Next
    End Sub

    ''' <summary>Asserts that File1..FileN hold the expected names, each still with its own Class (or none), FileTime and DWord FilePinned.</summary>
    Private Sub AssertList(expected As String())
        Dim list = Registry.CurrentUser.OpenSubKey(productKey & "\Recent File List")
        Dim entries As New List(Of String)
        For k = 1 To expected.Length
            Dim file = CStr(list.GetValue("File" & k))
            entries.Add("File" & k & "=" & file)
            ' A moved entry's Class must follow it. After cleaning, slot 2 holds SureSave1 and so
            ' must have no Class2, even though Plan_suresave_1 had one there before.
            Assert.Equal(If(file = withoutClass, Nothing, "Class of " & file), list.GetValue("Class" & k))
            Assert.Equal("Time of " & file, list.GetValue("FileTime" & k))
            Assert.Equal(file.Length, list.GetValue("FilePinned" & k))
            Assert.Equal(RegistryValueKind.DWord, list.GetValueKind("FilePinned" & k))
        Next
        ' Each entry has four values, less the one missing Class: 3*4-1 = 11 after cleaning and
        ' 5*4-1 = 19 unchanged. Values left behind in slots 4 and 5 would raise the count.
        Assert.Equal(expected.Length * 4 - 1, list.GetValueNames().Length)
        Assert.Equal(expected, entries)
    End Sub

    Private ReadOnly Property Unchanged As String()
        Get
            ' The Select overload with an index numbers the entries from 1, in the order SetUp
            ' wrote them.
            Return files.Select(Function(file, k) "File" & (k + 1) & "=" & file).ToArray()
        End Get
    End Property

    <Fact>
    Public Sub LoadAnnouncesItself()
        Call New Initialization().Initialize()
        Assert.Contains("SureSave Cleaner loaded", output.ToString())
    End Sub

    <Fact>
    Public Sub TerminateRemovesSafetyCopiesAndMovesTheRestDown()
        SetUp("1")
        Call New Initialization().Terminate()
        AssertList(cleaned)
    End Sub

    <Fact>
    Public Sub TerminateLeavesTheListWhenTheSwitchIsNotOn()
        SetUp("0")
        Call New Initialization().Terminate()
        AssertList(Unchanged)

        ' This is the second off state: the key exists but holds no switch.
        Registry.CurrentUser.CreateSubKey("SOFTWARE\RaldeRio\SureSave").DeleteValue("OnClean")
        Call New Initialization().Terminate()
        AssertList(Unchanged)

        ' This is the third off state: the whole vendor key is gone.
        Registry.CurrentUser.DeleteSubKeyTree("SOFTWARE\RaldeRio")
        Call New Initialization().Terminate()
        AssertList(Unchanged)
    End Sub

    <Fact>
    Public Sub CommandCleansStepByStep()
        SetUp("1")
        Call New Commands().Test()
        AssertList(cleaned)
        ' Splitting on the marker gives one more piece than it has occurrences, so two matches
        ' give 3 pieces. There is one match for each safety copy.
        Assert.Equal(2, output.ToString().Split({"*MATCH*"}, StringSplitOptions.None).Length - 1)
    End Sub

    <Fact>
    Public Sub CommandReportsAMissingRegistry()
        ' No switch key is written, but the list still is, so any change to it would show.
        SetUp(Nothing)
        Call New Commands().Test()
        AssertList(Unchanged)
        Assert.Contains("Registry not set", output.ToString())
        Assert.Contains("SureSave cleaner is off...", output.ToString())
    End Sub
End Class

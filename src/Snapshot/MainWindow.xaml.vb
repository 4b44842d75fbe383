Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Input
Imports Afw.Interop.ABBObjectAutomationInterfaces
Imports ABB.xA.Core
Imports Encryption


Namespace Snapshot
''' <summary>
''' Runs a batch of 800xA aspect snapshots. The constructor connects to the default 800xA system
''' through COM and reads folder and timing settings from the command line. It then creates the
''' working folders and decrypts a configuration text by trying each local network adapter's MAC
''' address as the key. The decrypted text fills the Aspects map and four labels, and these are
''' handed to a SnapshotWindow. StartClicked counts the aspects in each configured category and
''' seeds aspectIndexes with -1; FastStartClicked archives earlier output and drives timer_Tick,
''' which walks every aspect of each category in turn and asks SnapshotWindow to render it. A typed
''' key sequence reveals hidden buttons that decrypt the produced files.
''' </summary>
Public Class MainWindow


    ''' <summary>
    ''' Default system taken from the COM ABBSystems collection; every category lookup in
    ''' StartClicked and GetAllAspects goes through it.
    ''' </summary>
    Private objSystem As Afw.Interop.ABBObjectAutomationInterfaces.ABBSystem
    Private ABBSystems As Afw.Interop.ABBObjectAutomationInterfaces.ABBSystems
    Private Obj As Afw.Interop.ABBObjectAutomationInterfaces.ABBObject
    Private currentAspect As Afw.Interop.ABBObjectAutomationInterfaces.ABBAspect
    Private AllAspects As Afw.Interop.ABBObjectAutomationInterfaces.ABBAspects
    ''' <summary>
    ''' Maps a category key to the tail of its config line, taken from the last quote or '&lt;'. A
    ''' value of a quote or "&lt;/Value&gt;" switches on inherited aspects, and the value is also
    ''' passed to GetGraphic.
    ''' </summary>
    Dim Aspects As New Dictionary(Of String, String)
    ''' <summary>
    ''' Per category, the index of the aspect last handed to the snapshot window: -1 before the
    ''' first, Int32.MaxValue once finished, which makes GetAllAspects skip it.
    ''' </summary>
    Dim aspectIndexes As New Dictionary(Of String, Integer)
    Private AllAspectsCount As Integer = 0
    ''' <summary>
    ''' Empty means no category is loaded; timer_Tick reads empty after GetAllAspects as "everything
    ''' done".
    ''' </summary>
    Private currentAspectCategoryName As String
    ''' <summary>
    ''' A fresh timer is created on every tick and the previous one is stopped, so at most one tick
    ''' is pending.
    ''' </summary>
    Private timer As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Flipped by every Start/Stop press in FastStartClicked.
    ''' </summary>
    Private AutoRun As Boolean
    Private oSnapshotWindow As SnapshotWindow
    Private objectManager As AspectObjects.IDisposableObjectManager
    Dim dir As New Dictionary(Of String, String)
    Private HiddenWindow As String = ""
    ''' <summary>
    ''' Set on the first run so that later presses only pause or resume instead of re-archiving and
    ''' recounting.
    ''' </summary>
    Private Started As Boolean
    Private UnderLoc As String
    Private UndoneLoc As String
    Private ActiveLoc As String
    Private DecryptLoc As String
    Private FileLoc As String
    ''' <summary>
    ''' Raw waittime argument; one fixed value makes the program run unattended and close itself
    ''' when finished.
    ''' </summary>
    Private waittime As String
    Private DECPassword As String = "<DEC_PASSWORD>"
    Private s2 As String = "<UNLOCK_CODE>"
    ''' <summary>
    ''' Appended to each MAC address to form the TripleDesCipher key in the constructor.
    ''' </summary>
    Private s3 As String = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String("MTk3Nl8yMDE1MTIwMQ=="))
    Private FileConfig As String = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String("bGFlcnJpbmRleC50eHQ="))
    ''' <summary>
    ''' Folder of the running assembly's CodeBase, with an encoded prefix removed; it is the
    ''' fallback location of the config file.
    ''' </summary>
    Private s As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.GetName().CodeBase).Replace(System.Text.Encoding.UTF8.GetString(Convert.FromBase64String("ZmlsZTovLw==")), "")
    ''' <summary>
    ''' Integer wait passed to SnapshotWindow, clamped to 10..3000 in the constructor.
    ''' </summary>
    Private waittimeW As Integer

    Public Sub New()
        Dim macAddress As ArrayList
        Dim macaddrIsOK As Boolean = False
        ' Registered before any COM or ABB type is touched, so dependent assemblies can be found
        ' through AssemblyResolve.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf AssemblyResolve
        Dim counter As Integer
        Dim encryptedtext As String = ""
        Dim section As String
        Try
            ' Creates the ABBSystems COM object from its CLSID; any failure means the window
            ' closes before InitializeComponent runs.
            ABBSystems = CType(Activator.CreateInstance(Marshal.GetTypeFromCLSID(New Guid("7B6FD335-A9A1-11D2-88EB-00A024DEA171"))), Afw.Interop.ABBObjectAutomationInterfaces.ABBSystems)
            objSystem = CType(ABBSystems.DefaultSystem, Afw.Interop.ABBObjectAutomationInterfaces.ABBSystem)

        Catch ex As Exception
            MessageBox.Show("Make sure 800xA is installed")
            Me.Close()
            Exit Sub
        End Try

        dir = getargs()
        ' The same encoded key is written by getargs for a "dirfile=" argument; without that
        ' argument the default path is used.
        If Not dir.TryGetValue(System.Text.Encoding.UTF8.GetString(Convert.FromBase64String("MTk3Nl8yMDE1MTIwMQ==")), FileLoc) Then
            FileLoc = "Z:\Images_32000\" ' default file location
        End If
        If Not dir.TryGetValue(System.Text.Encoding.UTF8.GetString(Convert.FromBase64String("MUxhZXJyL1Nvbml3YWxfU25hcHNob3Q=")), waittime) Then
            waittime = "5"
        End If
        ' The default is 1800, and the result is then clamped: 5 becomes 10, and 5000 becomes
        ' 3000.
        If Not dir.TryGetValue(New String(Text.Encoding.UTF8.GetChars(Convert.FromBase64String("V2FpdFRpbWU="))), waittimeW) Then
            waittimeW = 1800
        End If
        If waittimeW < 10 Then
            waittimeW = 10
        End If
        If waittimeW > 3000 Then
            waittimeW = 3000
        End If

        If Not System.IO.Directory.Exists(FileLoc) Then
            MessageBox.Show("Directory does not exist : " & FileLoc)
            Me.Close()
            Exit Sub
        End If

        ' The four working folders are FileLoc plus fixed encoded suffixes, so FileLoc must end
        ' with a path separator.
        ActiveLoc = FileLoc & System.Text.Encoding.UTF8.GetString(Convert.FromBase64String("WkxhZXJyL1Nvbml3YWxfU25hcHNob3Q="))
        UnderLoc = FileLoc & System.Text.Encoding.UTF8.GetString(Convert.FromBase64String("WkxlZXJyX19Ib2xkaW5nXy8="))
        UndoneLoc = FileLoc & System.Text.Encoding.UTF8.GetString(Convert.FromBase64String("WkxhZXJyL1VuZGVyU25hcHNob3Q="))
        DecryptLoc = FileLoc & System.Text.Encoding.UTF8.GetString(Convert.FromBase64String("WkxhZXJyL1NuYXBzaG90X0RlY3J5cHQ="))
        InitializeComponent()
        LblMac.Content = ""
        ' Disposed in Window_Closing and passed to every GetGraphic call.
        objectManager = AspectObjects.ObjectManagerFactory.CreateObjectManager(System800xA.GetCurrent())
        Try
            If Not System.IO.Directory.Exists(UnderLoc) Then
                System.IO.Directory.CreateDirectory(UnderLoc)
            End If

            If Not System.IO.Directory.Exists(UndoneLoc) Then
                System.IO.Directory.CreateDirectory(UndoneLoc)
            End If

            If Not System.IO.Directory.Exists(ActiveLoc) Then
                System.IO.Directory.CreateDirectory(ActiveLoc)
            End If

            ' The Done subfolders receive the files that FastStartClicked moves out of the Under
            ' and Undone folders.
            If Not System.IO.Directory.Exists(UnderLoc & "Done\") Then
                System.IO.Directory.CreateDirectory(UnderLoc & "Done\")
            End If
            If Not System.IO.Directory.Exists(UndoneLoc & "Done\") Then
                System.IO.Directory.CreateDirectory(UndoneLoc & "Done\")
            End If

            macAddress = CType(getMacAddress(), ArrayList)
            counter = 0
            ' The copy in ActiveLoc takes precedence over the one beside the executable; if
            ' neither exists, encryptedtext stays empty.
            If System.IO.File.Exists(ActiveLoc & FileConfig) Then
                encryptedtext = System.IO.File.ReadAllText(ActiveLoc & FileConfig)

            Else
                If System.IO.File.Exists(s & "\" & FileConfig) Then
                    encryptedtext = System.IO.File.ReadAllText(s & "\" & FileConfig)

                End If
            End If
            ' Each MAC is tried in adapter order until one decrypts to non-empty text. A wrong key
            ' raises CryptographicException, which is swallowed so that the next adapter is tried.
            ' With three adapters where the second matches, the loop stops with counter at 2.
            While (counter < macAddress.Count And macaddrIsOK = False)
                Dim decrypt = New TripleDesCipher(macAddress(counter) & s3)
                Try
                    LblMac.Content = decrypt.Decrypt(encryptedtext)
                    If LblMac.Content <> "" Then
                        macaddrIsOK = True
                    End If
                Catch ex As Security.Cryptography.CryptographicException

                End Try
                decrypt = Nothing
                counter = counter + 1
            End While


        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        ' Empty content means no adapter key worked, so BtnStart stays disabled and the notice is
        ' shown instead.
        If LblMac.Content = "" Then

            LblMac.Content = ("Invalid MAC address in config file. Ensure the file is in the correct Directory" & Environment.NewLine & "Copy and Send the following to developer: ")
        Else
            BtnStart.IsEnabled = True

        End If

        ' The decrypted text is parsed line by line. A "##" line opens the category section, "--"
        ' or "==" closes it, and ";" opens the label section.
        Dim configText As String = LblMac.Content.ToString
        Dim lines() As String = configText.Split(Environment.NewLine)
        section = ""
        Aspects.Clear()
        For Each line As String In lines
            If line.Trim().StartsWith("##") Then
                section = "##"
            End If
            If line.Trim().StartsWith("--") Or line.Trim().StartsWith("==") Then
                section = ""
            End If
            If line.Trim().StartsWith(";") Then
                section = ";"
            End If
            If section = "##" Then
                ' Only lines ending in a quote, an rdf:li tag or a Value closing tag define a
                ' category.
                If line.Trim().EndsWith("""") Or line.Trim().EndsWith("<rdf:li>") Or line.Trim().EndsWith("</rdf:li>") Or line.Trim().EndsWith("</Value>") Or line.Trim().EndsWith("</value>") Or line.Trim().EndsWith("</VALUE>") Then
                    If line.TrimStart().StartsWith("Snapshot") Then
                        ' Lines starting with "Snapshot" take their key from the four characters
                        ' at index 10 and need at least 14 characters; other lines use characters
                        ' 1 to 4. A line whose trimmed text ends in "x</Value>" stores "</Value>".
                        ' A repeated key makes Add throw, and this loop is outside the Try.
                        Aspects.Add(line.TrimStart().Substring(10, 4).Trim(), line.Trim().Substring(line.Trim().LastIndexOfAny({""""c, "<"c})))
                    Else
                        Aspects.Add(line.Substring(1, 4).Trim(), line.Trim().Substring(line.Trim().LastIndexOfAny({""""c, "<"c})))
                    End If
                End If
            End If
            If section = ";" Then
                ' A ";1" line clears the four labels. The lines after it fill Label2, Label1,
                ' Label3 and Label6 in that order, and further lines are ignored.
                If line.Trim().StartsWith(";1") Then
                    Label2.Content = ""
                    Label1.Content = ""
                    Label3.Content = ""
                    Label6.Content = ""
                Else
                    If Label2.Content = "" Then
                        Label2.Content = line.Trim()
                    Else
                        If Label1.Content = "" Then
                            Label1.Content = line.Trim()
                        Else
                            If Label3.Content = "" Then
                                Label3.Content = line.Trim()
                            Else
                                If Label6.Content = "" Then
                                    Label6.Content = line.Trim()
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next
        ' Label6's text goes to the snapshot window; isDone starts True so that the first tick may
        ' begin a snapshot.
        oSnapshotWindow = New SnapshotWindow(DECPassword, UnderLoc, UndoneLoc, ActiveLoc, waittimeW, CStr(Label6.Content))
        oSnapshotWindow.isDone = True


        ' In unattended mode the run starts at once if the config was unlocked; otherwise the
        ' program closes immediately.
        If waittime = "1976" Then

            If BtnStart.IsEnabled = True Then

                StartClicked()
                FastStartClicked()
            Else
                CloseProgram(True) ' close program.
            End If
        End If

        oSnapshotWindow.Activate()
        oSnapshotWindow.Show()


    End Sub

    ''' <summary>
    ''' Returns an untyped ArrayList of the physical addresses as hex strings, skipping interfaces
    ''' whose address text is empty; the caller casts it.
    ''' </summary>
    Function getMacAddress()


        Dim macAddresses As String = ""
        Dim macaddr As New ArrayList()
        For Each nic As System.Net.NetworkInformation.NetworkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            macAddresses = nic.GetPhysicalAddress.ToString()
            If macAddresses <> "" Then
                macaddr.Add(macAddresses)
            End If
        Next
        Return macaddr
    End Function

#Region "aspects"
    ''' <summary>
    ''' Loads the first category, in Keys enumeration order, whose index is below Int32.MaxValue,
    ''' sets AllAspects and AllAspectsCount for it, and stops. If every category is finished,
    ''' currentAspectCategoryName stays empty.
    ''' </summary>
    Private Sub GetAllAspects()
        AllAspectsCount = 0
        currentAspectCategoryName = ""
        For Each aspect In aspectIndexes.Keys
            If aspectIndexes(aspect) < Int32.MaxValue Then
                currentAspectCategoryName = aspect
                AllAspects = CType(objSystem.AspectCategories.Item(currentAspectCategoryName).Aspects,
                        Afw.Interop.ABBObjectAutomationInterfaces.ABBAspects)
                ' Same inheritance rule as StartClicked, so the count here matches the count
                ' listed at start.
                If Aspects(currentAspectCategoryName) = """" Or Aspects(currentAspectCategoryName) = "</Value>" Then
                    AllAspects.IncludeInheritedAspects(True)
                Else
                    AllAspects.IncludeInheritedAspects(False)
                End If
                AllAspectsCount = AllAspects.Count
                Exit Sub
            End If

        Next


    End Sub
    ''' <summary>
    ''' One step of the snapshot loop, re-queued through a DispatcherTimer after each call.
    ''' </summary>
    Private Sub timer_Tick()

        If Not (timer Is Nothing) Then
            timer.IsEnabled = False
            timer.Stop()
            timer = Nothing
        End If
        If currentAspectCategoryName = "" Then
            GetAllAspects()
        End If
        ' Advances only when the snapshot window has finished its previous aspect and the run is
        ' not paused. Otherwise the tick just reschedules, which amounts to polling.
        If oSnapshotWindow.isDone And AutoRun Then
            currentAspect = Nothing
            If Not (currentAspectCategoryName = "") Then
                ' With a count of 3, the index moves -1→0→1→2; at 2 the Else branch marks the
                ' category finished and moves to the next category, whose index goes from -1 to 0.
                If aspectIndexes(currentAspectCategoryName) < AllAspectsCount - 1 Then
                    aspectIndexes(currentAspectCategoryName) = aspectIndexes(currentAspectCategoryName) + 1
                    currentAspect = CType(AllAspects(aspectIndexes(currentAspectCategoryName)), Afw.Interop.ABBObjectAutomationInterfaces.ABBAspect)
                    Obj = CType(currentAspect.Object, Afw.Interop.ABBObjectAutomationInterfaces.ABBObject)
                    lblFile.Content = currentAspect.AspectCategory.Name & " : " & (aspectIndexes(currentAspectCategoryName) + 1).ToString & "/" & AllAspectsCount & " : " & CType(Obj, Afw.Interop.ABBObjectAutomationInterfaces.IABBObject).Name(Type.Missing) & ":" & currentAspect.Name

                Else
                    aspectIndexes(currentAspectCategoryName) = Int32.MaxValue
                    GetAllAspects()
                    If Not (currentAspectCategoryName = "") Then
                        aspectIndexes(currentAspectCategoryName) = aspectIndexes(currentAspectCategoryName) + 1
                        ' StartClicked adds only categories with at least one aspect, so index 0
                        ' exists at that point.
                        currentAspect = CType(AllAspects(aspectIndexes(currentAspectCategoryName)), Afw.Interop.ABBObjectAutomationInterfaces.ABBAspect)
                        Obj = CType(currentAspect.Object, Afw.Interop.ABBObjectAutomationInterfaces.ABBObject)
                        lblFile.Content = currentAspect.AspectCategory.Name & " : " & (aspectIndexes(currentAspectCategoryName) + 1).ToString & "/" & AllAspectsCount & " : " & CType(Obj, Afw.Interop.ABBObjectAutomationInterfaces.IABBObject).Name(Type.Missing) & ":" & currentAspect.Name
                    End If

                End If
            End If

            ' No category is left, so the run ends; the Exit Sub also stops any further
            ' rescheduling.
            If currentAspectCategoryName = "" Then
                lblFile.Content = "All Checked "
                Started = False
                CloseProgram(False)
                Exit Sub
            Else
                ' Cleared before GetGraphic so that later ticks wait until the snapshot window
                ' reports done again.
                oSnapshotWindow.isDone = False
                oSnapshotWindow.GetGraphic(Obj, currentAspect, objectManager, Aspects(currentAspectCategoryName))

            End If

        End If



        ' Rescheduling happens on every path except the finished one, whether or not AutoRun is
        ' set.
        timer = New System.Windows.Threading.DispatcherTimer()
        AddHandler timer.Tick, AddressOf timer_Tick


        timer.Interval = New TimeSpan(0, 0, 0, 0, 0) ' call after wpf rendered the graphic


        timer.Start()

    End Sub

    ''' <summary>
    ''' One press both prepares the category counts and toggles the run.
    ''' </summary>
    Private Sub BtnStart_Click(sender As Object, e As RoutedEventArgs) Handles BtnStart.Click
        StartClicked()
        FastStartClicked()
    End Sub


    ''' <summary>
    ''' On the first run it rebuilds aspectIndexes and lists each category's name, padded to 40
    ''' characters, with its aspect count in LblMac. Categories that fail to resolve are skipped
    ''' silently, and categories with zero aspects are never added, so they are never visited.
    ''' </summary>
    Private Sub StartClicked()
        Dim categoryAspects As ABBAspects
        ' if app already started exit
        If Started = False Then
            'get All AspectCategories

            LblMac.Content = ""
            currentAspectCategoryName = ""
            aspectIndexes.Clear()

            For Each aspectCateg In Aspects.Keys
                Try
                    categoryAspects = CType(objSystem.AspectCategories.Item(aspectCateg).Aspects,
                    ABBAspects)
                    If Aspects(aspectCateg) = """" Or Aspects(aspectCateg) = "</Value>" Then
                        categoryAspects.IncludeInheritedAspects(True)
                    Else
                        categoryAspects.IncludeInheritedAspects(False)
                    End If
                    LblMac.Content = (LblMac.Content & Environment.NewLine & objSystem.AspectCategories(aspectCateg).Name.PadRight(40) & " : " & categoryAspects.Count.ToString)
                    If categoryAspects.Count > 0 Then
                        aspectIndexes.Add(aspectCateg, -1)
                    End If
                Catch ex As Exception

                End Try

            Next
            categoryAspects = Nothing

        End If
    End Sub
    ''' <summary>
    ''' Toggles AutoRun, so alternate presses pause and resume. Only the first press of a run
    ''' archives old output and resets indexes.
    ''' </summary>
    Private Sub FastStartClicked()
        AutoRun = Not AutoRun
        EnableFast()
        Dim renameF As String

        Dim f As String()
        ' Move files from Under and Undone to their Done folders
        If Started = False Then
            Started = True
            f = System.IO.Directory.GetFiles(UnderLoc)
            For Each aFile In f
                ' The target in Done is deleted first because File.Move fails when the destination
                ' exists. A locked file is reported and left in place.
                renameF = aFile.Replace(UnderLoc, UnderLoc & "Done\")
                If System.IO.File.Exists(renameF) Then
                    System.IO.File.Delete(renameF)
                End If
                Try
                    System.IO.File.Move(aFile, renameF)
                Catch ex As Exception
                    MessageBox.Show(aFile & " File(s) is in Use, close the file first.")
                End Try
            Next
            f = System.IO.Directory.GetFiles(UndoneLoc)
            For Each aFile In f
                renameF = aFile.Replace(UndoneLoc, UndoneLoc & "Done\")
                If System.IO.File.Exists(renameF) Then
                    System.IO.File.Delete(renameF)
                End If
                Try
                    System.IO.File.Move(aFile, renameF)
                Catch ex As Exception
                    MessageBox.Show(aFile & " File(s) is in Use, close the file first.")
                End Try
            Next
            For Each Name As String In Aspects.Keys
                If aspectIndexes.ContainsKey(Name) Then
                    aspectIndexes(Name) = -1
                End If
            Next
        End If
        ' Runs the first tick directly; later ticks come from the timer.
        If AutoRun Then
            timer_Tick()

        End If

    End Sub

    ''' <summary>
    ''' While running, the button offers "Stop" and lblStop is visible.
    ''' </summary>
    Private Sub EnableFast()
        If AutoRun Then
            BtnStart.Content = ("Stop")
            lblStop.Visibility = Windows.Visibility.Visible
            lblRunning.Visibility = Windows.Visibility.Hidden
        Else
            BtnStart.Content = ("Start")
            lblStop.Visibility = Windows.Visibility.Hidden
            lblRunning.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As RoutedEventArgs) Handles BtnClose.Click
        CloseProgram(True)
    End Sub
    ''' <summary>
    ''' Closes when in unattended mode or when asked to; otherwise it only stops the run and leaves
    ''' the window open.
    ''' </summary>
    Private Sub CloseProgram(ByVal always As Boolean)
        If waittime = "1976" Or always Then
            Me.Close()
            Me.Close()
        Else
            AutoRun = False

            EnableFast()
        End If
    End Sub
    ''' <summary>
    ''' Prefixes are matched case-insensitively, and the value is everything after the first '='.
    ''' Two arguments with the same prefix make Add throw.
    ''' </summary>
    Private Function getargs() As Dictionary(Of String, String)
        Dim dic As New Dictionary(Of String, String)
        Dim dirDir As String = ""
        For Each argument As String In Environment.GetCommandLineArgs
            If argument.ToLower.StartsWith("dirfile=") Then
                dirDir = argument.Substring(argument.IndexOf("=") + 1)
                dic.Add(System.Text.Encoding.UTF8.GetString(Convert.FromBase64String("MTk3Nl8yMDE1MTIwMQ==")), dirDir)
            End If

            If argument.ToLower.StartsWith("waittime=") Then
                dirDir = argument.Substring(argument.IndexOf("=") + 1).ToLower()
                dic.Add(System.Text.Encoding.UTF8.GetString(Convert.FromBase64String("MUxhZXJyL1Nvbml3YWxfU25hcHNob3Q=")), dirDir)
            End If
            If argument.ToLower.StartsWith("waittimew=") Then
                dirDir = argument.Substring(argument.IndexOf("=") + 1).ToLower()
                dic.Add(New String(Text.Encoding.UTF8.GetChars(Convert.FromBase64String("V2FpdFRpbWU="))), dirDir)
            End If
        Next
        Return dic
    End Function

    ''' <summary>
    ''' Returns Nothing for ABB.xA assemblies so the default loading handles them. Other assemblies
    ''' are looked up as name.dll under the SOFTWARE variable's App Paths folder, first with "
    ''' (x86)" removed and then unchanged. Any exception also yields Nothing.
    ''' </summary>
    Private Function AssemblyResolve(sender As Object, args As ResolveEventArgs) As System.Reflection.Assembly
        Try

            Dim name As String = args.Name.Split(","c)(0)

            If name.StartsWith("ABB.xA") Then
                Return Nothing
            End If

            Dim envKey As String = Environment.GetEnvironmentVariable("SOFTWARE") + "\Microsoft\Windows\CurrentVersion\App Paths"

            Dim softwarePath As String = envKey
            softwarePath = softwarePath.Replace(" (x86)", "")

            Dim paths As String() = {softwarePath, envKey}


            For Each path As String In paths

                Dim filename As String = path & "\" & name & ".dll"

                If System.IO.File.Exists(filename) Then
                    Return Assembly.LoadFrom(filename)
                End If
            Next
        Catch ex As Exception
            ' ignore
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' While the hidden buttons are visible, any key clears the buffer. Otherwise keys are
    ''' appended, and the buttons appear only while the buffer ends with s2.
    ''' </summary>
    Private Sub Window_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        If Me.BtnHide.Visibility = Windows.Visibility.Visible Then
            HiddenWindow = ""

            Exit Sub
        End If
        ' Only top-row digit keys strictly between D0 and D9 count, and each adds its full name,
        ' such as "D5".
        If e.Key < Windows.Input.Key.D9 And e.Key > Windows.Input.Key.D0 Then
            HiddenWindow = HiddenWindow & e.Key.ToString
        End If
        ' Dropping the six-character "NumPad" prefix leaves the digit, so NumPad3 adds "3". Numpad
        ' keys also lie between A and OemClear in the Key enumeration, so they add their full name
        ' as well.
        If e.Key < Windows.Input.Key.NumPad9 And e.Key > Windows.Input.Key.NumPad0 Then
            HiddenWindow = HiddenWindow & e.Key.ToString.Substring(6)
        End If
        If e.Key < Windows.Input.Key.OemClear And e.Key > Windows.Input.Key.A Then
            HiddenWindow = HiddenWindow & e.Key.ToString.Substring(0)
        End If
        If HiddenWindow.EndsWith(s2) Then
            Me.BtnHide.Visibility = Windows.Visibility.Visible
            Me.BtnFileDecrypt.Visibility = Windows.Visibility.Visible
        Else
            Me.BtnHide.Visibility = Windows.Visibility.Hidden
            Me.BtnFileDecrypt.Visibility = Windows.Visibility.Hidden
        End If

    End Sub

    Private Sub BtnHide_Click(sender As Object, e As RoutedEventArgs) Handles BtnHide.Click
        Me.BtnHide.Visibility = Windows.Visibility.Hidden
        Me.BtnFileDecrypt.Visibility = Windows.Visibility.Hidden
        HiddenWindow = ""
    End Sub

    ''' <summary>
    ''' Empties or creates DecryptLoc, then writes a decrypted copy of every top-level file in
    ''' UnderLoc under the same file name. Files already moved to Done are not included.
    ''' </summary>
    Private Sub BtnFileDecrypt_Click(sender As Object, e As RoutedEventArgs) Handles BtnFileDecrypt.Click
        Me.Cursor = Cursors.Wait
        Dim decryptLine As String
        If System.IO.Directory.Exists(DecryptLoc) Then
            Dim ff As String()
            ff = System.IO.Directory.GetFiles(DecryptLoc)
            For Each aFile In ff
                System.IO.File.Delete(aFile)
            Next

        Else
            System.IO.Directory.CreateDirectory(DecryptLoc)

        End If
        Dim ff2 As String()
        ff2 = System.IO.Directory.GetFiles(UnderLoc)
        For Each aFile In ff2
            decryptLine = oSnapshotWindow.Decrypt(aFile, DECPassword)


            Dim objStreamWriter As New System.IO.StreamWriter(DecryptLoc & aFile.Substring(UnderLoc.Length), False)
            objStreamWriter.WriteLine(decryptLine)
            objStreamWriter.Close()
            objStreamWriter.Dispose()
        Next
        Me.Cursor = Nothing
        MessageBox.Show("Getting Details for Under Snapshot (these Details will be on the generated XML file)")

    End Sub

    ''' <summary>
    ''' Marking every index Int32.MaxValue means any tick that still runs finds no category. COM
    ''' references are then released and the object manager and snapshot window disposed.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing

        For Each aspect In Aspects.Keys
            If aspectIndexes.ContainsKey(aspect) Then
                aspectIndexes(aspect) = Int32.MaxValue
            End If
        Next
        objSystem = Nothing
        ABBSystems = Nothing
        currentAspect = Nothing
        AllAspects = Nothing
        If Not (objectManager Is Nothing) Then
            objectManager.Dispose()
        End If
        If Not (oSnapshotWindow Is Nothing) Then oSnapshotWindow.Dispose()



    End Sub
#End Region

End Class
End Namespace

Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Windows
Imports System.Windows.Input
Imports ABB.xA.Core.AspectObjects
Imports ABB.xA.Core
Imports Afw.Interop.ABBObjectAutomationInterfaces
Imports Embedded

''' <summary>
''' Main window of a snapshot tool that reads a registration key, builds the list of aspect
''' categories to process, and walks through their aspects one by one with a self-rearming
''' DispatcherTimer. Each aspect is handed to the SnapshotWindow, and the timer waits until that
''' window reports it is done before moving on.
''' </summary>
Public Class MainWindow

    ''' <summary>
    ''' References into the 800xA object model. They are held here so the timer ticks can keep
    ''' working on the current category's aspect list, object and aspect between calls.
    ''' </summary>
    Private m_abbSystem As ABBSystem
    Private m_abbSystems As ABBSystems
    Private m_abbObject As ABBObject
    Private m_Aspect As ABBAspect
    Private m_abbAspects As ABBAspects
    ''' <summary>
    ''' List of Aspect Categories to export
    ''' </summary>
    ''' <remarks></remarks>
    Private m_AspectsCategories As New Dictionary(Of String, String)
    ''' <summary>
    ''' List of loaded AspectCategories with Actual Position
    ''' </summary>
    ''' <remarks></remarks>
    Private m_AspectCategoriesProgress As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Snapshots count
    ''' </summary>
    ''' <remarks></remarks>
    Private m_SnapshotCount As Integer = ResourceBlob.ReadInt32(600)
    ''' <summary>
    ''' Current Aspect Category
    ''' </summary>
    ''' <remarks></remarks>
    Private m_AspectCategory As String
    ''' <summary>
    ''' Timer for running snapshot process
    ''' </summary>
    ''' <remarks></remarks>
    Private m_Timer As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' is running snapshot
    ''' </summary>
    ''' <remarks></remarks>
    Private m_IsRunning As Boolean
    ''' <summary>
    ''' Files snapshot window
    ''' </summary>
    ''' <remarks></remarks>
    Private m_dialog As SnapshotWindow
    ''' <summary>
    ''' Object manager
    ''' </summary>
    ''' <remarks></remarks>
    Private m_manager As IDisposableObjectManager

    ''' <summary>
    ''' Dictionary with arguments from command line
    ''' </summary>
    ''' <remarks></remarks>
    Private m_arguments As New Dictionary(Of String, String)
    ''' <summary>
    ''' Buffer of recently typed key names; Window_KeyUp compares its tail with m_UnlockSequence to
    ''' reveal the hidden buttons.
    ''' </summary>
    Private m_LastKey As String = ""
    ''' <summary>
    ''' Set once StartStop has archived old files and reset positions. While it stays set,
    ''' LoadAspectCategories and that archiving step are skipped. It is cleared again only when
    ''' every category has been processed.
    ''' </summary>
    Private m_Started As Boolean
    ''' <summary>
    ''' Directory of the encrypted report files
    ''' </summary>
    ''' <remarks></remarks>
    Private m_ReportFolder As String
    ''' <summary>
    ''' Folder receiving new snapshot files; StartStop moves its top-level files into an archive
    ''' subfolder on the first start.
    ''' </summary>
    Private m_SnapshotFolder As String
    ''' <summary>
    ''' Folder searched first for the registration key file, before the executable's own folder.
    ''' </summary>
    Private m_KeyFolder As String
    ''' <summary>
    ''' Directory where saving decrypted actual snapshot 
    ''' </summary>
    ''' <remarks></remarks>
    Private m_TmpFolder As String
    ''' <summary>
    ''' Module root from the command line or a string-table default; every working folder is built
    ''' by plain string concatenation onto it.
    ''' </summary>
    Private strModulesPath As String
    ''' <summary>
    ''' Category-name argument, lowercased by ReadModulePropertiesDS. When it equals one particular
    ''' string-table value, the window runs unattended: it starts on its own and closes when
    ''' finished.
    ''' </summary>
    Private m_AspectsCatName As String
    ''' <summary>
    ''' Snapshot password
    ''' </summary>
    ''' <remarks></remarks>
    Private m_pass As String = StringTable.ReadString(628)
    ''' <summary>
    ''' Key sequence that must end the typed-key buffer to show BtnHide and BtnFileDecrypt.
    ''' </summary>
    Private m_UnlockSequence As String = StringTable.ReadString(647)
    ''' <summary>
    ''' Appended to each MAC address to form the TripleDesCipher key tried against the registration
    ''' file.
    ''' </summary>
    Private m_KeySuffix As String = StringTable.ReadString(662)
    ''' <summary>
    ''' Name of the registration key file, looked up in m_KeyFolder and then next to the executable.
    ''' </summary>
    Private m_KeyFileName As String = StringTable.ReadString(683)
    ''' <summary>
    ''' Directory of the running assembly, taken from its CodeBase with one string-table fragment
    ''' removed so it can be joined to file names.
    ''' </summary>
    Private m_current_path As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase).Replace(StringTable.ReadString(732), "")
    ''' <summary>
    ''' Snapshot interval passed to SnapshotWindow, clamped in the constructor between two stored
    ''' bounds.
    ''' </summary>
    Private m_IntervalInMinutes As Integer

    ''' <summary>
    ''' Builds all state in a fixed order: connect to the system, read arguments, check and create
    ''' folders, decrypt the registration, parse it, then create the SnapshotWindow. On early
    ''' failures it closes the window and returns before InitializeComponent.
    ''' </summary>
    Public Sub New()
        Dim idx As Integer
        Dim Personal As String
        Dim isfirst As Boolean = CBool(ResourceBlob.ReadInt32(604))
        ' Registered before ABBSystems is created, so assembly binds that fail while constructing
        ' the system objects are already routed to AssemblyResolve.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf AssemblyResolve
        Personal = ""

        Try
            ' Without a default system nothing else can work, so a failure here shows a message
            ' and abandons construction.
            Me.m_abbSystems = New ABBSystems()
            Me.m_abbSystem = Me.m_abbSystems.DefaultSystem

        Catch ex As Exception
            MessageBox.Show(StringTable.ReadString(818))
            Me.Close()
            Return
        End Try
        m_arguments = ReadModulePropertiesDS()
        If Not m_arguments.TryGetValue(StringTable.ReadString(310), strModulesPath) Then
            strModulesPath = StringTable.ReadString(867)
        End If
        If Not m_arguments.TryGetValue(StringTable.ReadString(334), m_AspectsCatName) Then
            m_AspectsCatName = StringTable.ReadString(872)
        End If
        Dim interval As String = ""
        ' OrElse stops TryParse from running when the key is absent; a missing or non-numeric
        ' interval both fall back to the stored default.
        If Not m_arguments.TryGetValue(StringTable.ReadString(366), interval) OrElse Not Integer.TryParse(interval, m_IntervalInMinutes) Then
            m_IntervalInMinutes = ResourceBlob.ReadInt32(608)
        End If
        ' The two checks clamp the interval into a stored range, replacing an out-of-range value
        ' with a stored substitute on each side.
        If m_IntervalInMinutes < ResourceBlob.ReadInt32(612) Then
            m_IntervalInMinutes = ResourceBlob.ReadInt32(616)
        End If
        If m_IntervalInMinutes > ResourceBlob.ReadInt32(620) Then
            m_IntervalInMinutes = ResourceBlob.ReadInt32(624)
        End If
        ' The module path must already exist; it is not created, and a missing path ends
        ' construction with a message.
        If Not System.IO.Directory.Exists(strModulesPath) Then
            MessageBox.Show(StringTable.ReadString(885) & strModulesPath & StringTable.ReadString(900))
            Me.Close()
            Return
        End If
        ' Working folders are joined by string concatenation, not Path.Combine, so any separators
        ' must come from the path or the string-table suffixes.
        m_KeyFolder = strModulesPath & StringTable.ReadString(933)
        m_ReportFolder = strModulesPath & StringTable.ReadString(978)
        m_SnapshotFolder = strModulesPath & StringTable.ReadString(1033)
        m_TmpFolder = strModulesPath & StringTable.ReadString(1096)
        InitializeComponent()

        ' Cleared because an empty label later means "no registration decrypted".
        LblMac.Content = ""
        m_manager = ObjectManagerFactory.CreateObjectManager(System800xA.GetCurrent())
        Try
            ' Each folder and the archive subfolders are created only when missing. Any IO failure
            ' jumps to the outer Catch, which shows the message and lets construction continue.
            If Not System.IO.Directory.Exists(m_ReportFolder) Then
                System.IO.Directory.CreateDirectory(m_ReportFolder)
            End If

            If Not System.IO.Directory.Exists(m_SnapshotFolder) Then
                System.IO.Directory.CreateDirectory(m_SnapshotFolder)
            End If

            If Not System.IO.Directory.Exists(m_KeyFolder) Then
                System.IO.Directory.CreateDirectory(m_KeyFolder)
            End If

            If Not System.IO.Directory.Exists(m_ReportFolder & StringTable.ReadString(1165)) Then
                System.IO.Directory.CreateDirectory(m_ReportFolder & StringTable.ReadString(1165))
            End If

            If Not System.IO.Directory.Exists(m_SnapshotFolder & StringTable.ReadString(1165)) Then
                System.IO.Directory.CreateDirectory(m_SnapshotFolder & StringTable.ReadString(1165))
            End If


            ' Every non-empty MAC address is a candidate key, so the registration works on
            ' whichever adapter it was issued for.
            Dim al As ArrayList = getMacAddress()
            idx = ResourceBlob.ReadInt32(628)
            ' The key folder wins over the executable folder. If neither file exists, Personal
            ' stays empty and the decryption attempts below cannot produce text.
            If System.IO.File.Exists(m_KeyFolder & m_KeyFileName) Then
                Personal = System.IO.File.ReadAllText(m_KeyFolder & m_KeyFileName)
            ElseIf System.IO.File.Exists(m_current_path & StringTable.ReadString(504) & m_KeyFileName) Then
                Personal = System.IO.File.ReadAllText(m_current_path & StringTable.ReadString(504) & m_KeyFileName)
            End If
            ' Tries the adapters in the order getMacAddress returned them, while idx is in range
            ' and isfirst still equals the stored start flag. Example: with adapters A and B and a
            ' key made for B, A throws CryptographicException and idx advances; B's result fills
            ' LblMac and reassigns isfirst.
            While idx < al.Count And isfirst = CBool(ResourceBlob.ReadInt32(644))
                Dim al5 As New TripleDesCipher(al(idx) & m_KeySuffix)
                Try
                    ' A wrong key is expected here: the CryptographicException is swallowed so the
                    ' next adapter is tried.
                    LblMac.Content = al5.Decrypt(Personal)
                    If LblMac.Content <> "" Then
                        isfirst = CBool(ResourceBlob.ReadInt32(636))
                    End If
                Catch ex As Security.Cryptography.CryptographicException
                End Try
                al5 = Nothing
                idx += ResourceBlob.ReadInt32(640)
            End While
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        ' With no decrypted text, the label shows a two-line message and BtnStart keeps its XAML
        ' state. Otherwise the start button's enabled state comes from a stored flag.
        If LblMac.Content = "" Then
            LblMac.Content = StringTable.ReadString(1174) & Environment.NewLine & StringTable.ReadString(1207)
        Else
            BtnStart.IsEnabled = CBool(ResourceBlob.ReadInt32(652))
        End If

        ' Check for registration
        Dim lines() As String = LblMac.Content.ToString.Split(Environment.NewLine)
        Dim ntc As String = ""
        m_AspectsCategories.Clear()
        idx = ResourceBlob.ReadInt32(668)
        For Each line As String In lines
            If line.Trim().StartsWith(StringTable.ReadString(1379)) Then ntc = StringTable.ReadString(1379)
            If line.Trim().StartsWith(StringTable.ReadString(1402)) Or line.Trim().StartsWith(StringTable.ReadString(1411)) Then ntc = ""
            If line.Trim().StartsWith(StringTable.ReadString(1432)) Then ntc = StringTable.ReadString(1432)

            If ntc = StringTable.ReadString(1379) Then
                ' Only lines in the category section ending in one of six type markers become
                ' entries, mapping a category name to its marker. The markers later decide whether
                ' inherited aspects are included.
                If line.Trim().EndsWith(StringTable.ReadString(123)) Or line.Trim().EndsWith(StringTable.ReadString(1453)) Or line.Trim().EndsWith(StringTable.ReadString(1460)) Or line.Trim().EndsWith(StringTable.ReadString(130)) Or line.Trim().EndsWith(StringTable.ReadString(1467)) Or line.Trim().EndsWith(StringTable.ReadString(1474)) Then
                    ' Names and markers are cut from fixed columns, with different offsets when
                    ' the line starts with a particular prefix. A line too short for these columns
                    ' throws, and a repeated name makes Dictionary.Add throw; neither is caught in
                    ' the constructor.
                    If line.TrimStart().StartsWith(StringTable.ReadString(1481)) Then
                        m_AspectsCategories.Add(line.TrimStart().Substring(ResourceBlob.ReadInt32(692), ResourceBlob.ReadInt32(696)).Trim(), line.Substring(line.Length - ResourceBlob.ReadInt32(700)).Trim())
                    Else
                        m_AspectsCategories.Add(line.Substring(ResourceBlob.ReadInt32(704), ResourceBlob.ReadInt32(708)).Trim(), line.Substring(line.Length - ResourceBlob.ReadInt32(712)).Trim())
                    End If
                End If
            End If

            ' In the information section, a marker line clears four labels. The next lines then
            ' fill Label2, Label1, Label3 and Label6 in that order, and further lines are ignored.
            ' Example: after the marker, lines P, Q, R, S, T put P in Label2, Q in Label1, R in
            ' Label3 and S in Label6, and drop T.
            If ntc = StringTable.ReadString(1432) Then
                If line.Trim().StartsWith(StringTable.ReadString(1484)) Then
                    Label2.Content = ""
                    Label1.Content = ""
                    Label3.Content = ""
                    Label6.Content = ""
                ElseIf Label2.Content = "" Then
                    Label2.Content = line.Trim()
                ElseIf Label1.Content = "" Then
                    Label1.Content = line.Trim()
                ElseIf Label3.Content = "" Then
                    Label3.Content = line.Trim()
                ElseIf Label6.Content = "" Then
                    Label6.Content = line.Trim()
                End If
            End If

        Next

        ' Label6 was filled by the registration text just above, so its content reaches
        ' SnapshotWindow only because this runs after the parsing loop.
        m_dialog = New SnapshotWindow(m_pass, m_ReportFolder, m_SnapshotFolder, m_KeyFolder, m_IntervalInMinutes, Me.Label6.Content)
        m_dialog.isDone = CBool(ResourceBlob.ReadInt32(656))

        ' Unattended mode: with a usable registration it starts straight away. Otherwise
        ' CloseOrStop closes the window, because the same category-name comparison holds inside
        ' it.
        If m_AspectsCatName = StringTable.ReadString(268) Then
            If BtnStart.IsEnabled Then
                LoadAspectCategories()
                StartStop()
            Else
                CloseOrStop(CBool(ResourceBlob.ReadInt32(752)))
            End If
        End If

        m_dialog.Activate()
        m_dialog.Show()
    End Sub

    ' This function retrieves the MAC addresses of the network interfaces
    ' on the PC
    Function getMacAddress()
        Dim Nic As System.Net.NetworkInformation.NetworkInterface = Nothing
        Dim tmp As String = ""
        Dim al As ArrayList = New ArrayList
        ' Addresses keep the adapter enumeration order of GetAllNetworkInterfaces, which fixes the
        ' order in which keys are tried.
        For Each Nic In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            tmp = Nic.GetPhysicalAddress.ToString
            ' Adapters whose physical address prints as an empty string are skipped, since they
            ' cannot form a key.
            If tmp <> "" Then
                al.Add(tmp)
            End If
        Next
        Nic = Nothing
        Return (al)
    End Function

    ''' <summary>
    ''' Chooses the first category, in dictionary enumeration order, whose position is still below a
    ''' stored threshold. It loads that category's aspects and sets m_SnapshotCount to their count.
    ''' When no category qualifies, m_AspectCategory stays empty and the count keeps a stored value,
    ''' which tells the tick the run is over.
    ''' </summary>
    Private Sub GetAspectName()
        m_SnapshotCount = ResourceBlob.ReadInt32(60)
        m_AspectCategory = ""
        For Each katname As String In m_AspectCategoriesProgress.Keys
            If m_AspectCategoriesProgress.Item(katname) < ResourceBlob.ReadInt32(64) Then
                m_AspectCategory = katname
                m_abbAspects = Me.m_abbSystem.AspectCategories.Item(m_AspectCategory).Aspects
                ' The category's type marker from the registration decides whether inherited
                ' aspects are counted. LoadAspectCategories uses the same rule, so both methods
                ' see the same aspect list.
                If m_AspectsCategories.Item(m_AspectCategory) = StringTable.ReadString(123) Or m_AspectsCategories.Item(m_AspectCategory) = StringTable.ReadString(130) Then
                    m_abbAspects.IncludeInheritedAspects(CBool(ResourceBlob.ReadInt32(84)))
                Else
                    m_abbAspects.IncludeInheritedAspects(CBool(ResourceBlob.ReadInt32(88)))
                End If
                m_SnapshotCount = m_abbAspects.Count
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' One step of the processing loop. It discards the current timer, picks or advances the aspect
    ''' when the dialog is done and the run is active, hands that aspect to the dialog, and re-arms
    ''' a new one-shot timer.
    ''' </summary>
    Private Sub m_Timer_Tick()
        ' Stopping and dropping the previous timer means that calling this directly from StartStop
        ' never leaves two timers firing.
        If Not Me.m_Timer Is Nothing Then
            Me.m_Timer.IsEnabled = CBool(ResourceBlob.ReadInt32(92))
            Me.m_Timer.Stop()
            Me.m_Timer = Nothing
        End If
        If m_AspectCategory = "" Then
            GetAspectName()
        End If
        ' Only at End of snapshot when user don't have clicked STOP
        If m_dialog.isDone And Me.m_IsRunning Then
            Me.m_Aspect = Nothing
            If m_AspectCategory <> "" Then
                ' Advances within the category while the position is below the count minus a
                ' stored offset. Otherwise it resets this category's position to a stored value
                ' and moves on to the next category through GetAspectName.
                If m_AspectCategoriesProgress.Item(m_AspectCategory) < (m_SnapshotCount - ResourceBlob.ReadInt32(112)) Then
                    m_AspectCategoriesProgress.Item(m_AspectCategory) = m_AspectCategoriesProgress.Item(m_AspectCategory) + ResourceBlob.ReadInt32(116)
                    ' Position is used directly as the index into m_abbAspects, so it must stay
                    ' inside the list loaded by GetAspectName.
                    Me.m_Aspect = Me.m_abbAspects(m_AspectCategoriesProgress.Item(m_AspectCategory))
                    Me.m_abbObject = Me.m_Aspect.Object
                    lblFile.Content = Me.m_Aspect.AspectCategory.Name & StringTable.ReadString(137) & (m_AspectCategoriesProgress.Item(m_AspectCategory) + ResourceBlob.ReadInt32(136)).ToString & StringTable.ReadString(144) & m_SnapshotCount & StringTable.ReadString(147) & Me.m_abbObject.Name & StringTable.ReadString(150) & Me.m_Aspect.Name
                Else
                    m_AspectCategoriesProgress.Item(m_AspectCategory) = ResourceBlob.ReadInt32(164)
                    GetAspectName()
                    If m_AspectCategory <> "" Then
                        m_AspectCategoriesProgress.Item(m_AspectCategory) = m_AspectCategoriesProgress.Item(m_AspectCategory) + ResourceBlob.ReadInt32(176)
                        Me.m_Aspect = Me.m_abbAspects(m_AspectCategoriesProgress.Item(m_AspectCategory))
                        Me.m_abbObject = Me.m_Aspect.Object
                        lblFile.Content = Me.m_Aspect.AspectCategory.Name & StringTable.ReadString(137) & (m_AspectCategoriesProgress.Item(m_AspectCategory) + ResourceBlob.ReadInt32(196)).ToString & StringTable.ReadString(144) & m_SnapshotCount & StringTable.ReadString(147) & Me.m_abbObject.Name & StringTable.ReadString(150) & Me.m_Aspect.Name
                    End If
                End If
            End If

            ' No category left means the run has finished. It returns without re-arming the timer,
            ' so polling stops and m_Started is reset for a fresh start.
            If m_AspectCategory = "" Then
                lblFile.Content = StringTable.ReadString(153)
                m_Started = CBool(ResourceBlob.ReadInt32(232))
                CloseOrStop(CBool(ResourceBlob.ReadInt32(236)))
                Exit Sub
            Else
                ' isDone is reset before GetGraphic. The next tick advances only once
                ' m_dialog.isDone reads True again.
                m_dialog.isDone = CBool(ResourceBlob.ReadInt32(240))
                m_dialog.GetGraphic(Me.m_abbObject, Me.m_Aspect, Me.m_manager, Me.m_AspectsCategories.Item(m_AspectCategory))
            End If
        End If

        ' Re-armed on every pass except the finished one, even while stopped or while the dialog
        ' is busy. Stopping therefore only pauses the advancing; the timer keeps polling.
        Me.m_Timer = New System.Windows.Threading.DispatcherTimer
        AddHandler Me.m_Timer.Tick, AddressOf m_Timer_Tick
        Me.m_Timer.Interval = New TimeSpan(ResourceBlob.ReadInt32(244), ResourceBlob.ReadInt32(248), ResourceBlob.ReadInt32(252), ResourceBlob.ReadInt32(256), ResourceBlob.ReadInt32(260))

        Me.m_Timer.Start()
    End Sub

    ''' <summary>
    ''' LoadAspectCategories does nothing once started, so later clicks only toggle the running
    ''' state.
    ''' </summary>
    Private Sub BtnStart_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnStart.Click
        LoadAspectCategories()
        StartStop()
    End Sub

    ''' <summary>
    ''' Rebuilds the progress table from the registered categories on a fresh start, and lists each
    ''' category with its aspect count in LblMac.
    ''' </summary>
    Private Sub LoadAspectCategories()
        Dim aspects As ABBAspects
        If Not m_Started Then
            LblMac.Content = ""
            m_AspectCategory = ""
            m_AspectCategoriesProgress.Clear()
            For Each katname As String In m_AspectsCategories.Keys
                Try
                    ' A category name missing from the system throws, and the empty Catch skips
                    ' that category so the others still load.
                    aspects = Me.m_abbSystem.AspectCategories.Item(katname).Aspects
                    If m_AspectsCategories.Item(katname) = StringTable.ReadString(123) Or m_AspectsCategories.Item(katname) = StringTable.ReadString(130) Then
                        aspects.IncludeInheritedAspects(CBool(ResourceBlob.ReadInt32(280)))
                    Else
                        aspects.IncludeInheritedAspects(CBool(ResourceBlob.ReadInt32(284)))
                    End If
                    LblMac.Content = LblMac.Content & Environment.NewLine & Me.m_abbSystem.AspectCategories.Item(katname).Name.PadRight(ResourceBlob.ReadInt32(288)) & StringTable.ReadString(137) & aspects.Count.ToString()
                    ' Only categories with more aspects than a stored minimum get a start
                    ' position, so GetAspectName never selects empty ones.
                    If aspects.Count > ResourceBlob.ReadInt32(292) Then
                        m_AspectCategoriesProgress.Add(katname, ResourceBlob.ReadInt32(296))
                    End If
                Catch ex As Exception
                End Try

            Next

            aspects = Nothing


        End If
    End Sub

    ''' <summary>
    ''' Keeps the button caption and the stop/running labels matched to m_IsRunning; both StartStop
    ''' and CloseOrStop call it after changing that flag.
    ''' </summary>
    Private Sub Button_Refresh()
        If Me.m_IsRunning Then
            Me.BtnStart.Content = StringTable.ReadString(200)
            Me.lblStop.Visibility = CType(ResourceBlob.ReadInt32(300), Visibility)
            Me.lblRunning.Visibility = CType(ResourceBlob.ReadInt32(304), Visibility)
        Else
            Me.BtnStart.Content = StringTable.ReadString(211)
            Me.lblStop.Visibility = CType(ResourceBlob.ReadInt32(308), Visibility)
            Me.lblRunning.Visibility = CType(ResourceBlob.ReadInt32(312), Visibility)
        End If
    End Sub

    Private Sub StartStop()
        ' Derives the new running state by comparing the current one with a stored flag.
        Me.m_IsRunning = (Me.m_IsRunning = CBool(ResourceBlob.ReadInt32(316)))

        Button_Refresh()

        ' Only on a fresh start: top-level files of the report and snapshot folders are moved into
        ' an archive subfolder, and the progress positions are reset.
        If Not m_Started Then
            m_Started = CBool(ResourceBlob.ReadInt32(320))
            Dim reportFiles() As String = System.IO.Directory.GetFiles(m_ReportFolder)
            For Each filePath In reportFiles

                ' Replace swaps the folder prefix for folder plus archive suffix.
                ' Directory.GetFiles lists top-level files only, so files already in the archive
                ' are not moved again.
                Dim archivePath As String = filePath.Replace(m_ReportFolder, m_ReportFolder & StringTable.ReadString(222))

                ' An archived file with the same name is deleted first, so the newest copy
                ' replaces it. A failed move is reported for that file and the loop continues.
                If System.IO.File.Exists(archivePath) Then
                    System.IO.File.Delete(archivePath)
                End If
                Try
                    System.IO.File.Move(filePath, archivePath)
                Catch ex As Exception
                    MessageBox.Show(filePath & StringTable.ReadString(233))
                End Try

            Next
            Dim snapshotFiles() As String = System.IO.Directory.GetFiles(m_SnapshotFolder)
            For Each filePath In snapshotFiles
                Dim archivePath As String = filePath.Replace(m_SnapshotFolder, m_SnapshotFolder & StringTable.ReadString(222))

                If System.IO.File.Exists(archivePath) Then
                    System.IO.File.Delete(archivePath)
                End If
                Try
                    System.IO.File.Move(filePath, archivePath)
                Catch ex As Exception
                    MessageBox.Show(filePath & StringTable.ReadString(233))
                End Try

            Next
            For Each key In m_AspectsCategories.Keys
                If m_AspectCategoriesProgress.ContainsKey(key) Then
                    m_AspectCategoriesProgress.Item(key) = ResourceBlob.ReadInt32(340)
                End If
            Next

        End If

        ' Runs the first tick at once instead of waiting one timer interval.
        If Me.m_IsRunning Then
            m_Timer_Tick()
        End If
    End Sub

    Private Sub BtnClose_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnClose.Click
        CloseOrStop(CBool(ResourceBlob.ReadInt32(344)))
    End Sub

    ''' <summary>
    ''' Closes the window in unattended mode or when asked to; otherwise it only stops the run and
    ''' refreshes the buttons, leaving the window open.
    ''' </summary>
    Private Sub CloseOrStop(ByVal fromconfiguration As Boolean)
        If m_AspectsCatName = StringTable.ReadString(268) Or fromconfiguration Then
            Close()
            Close()
        Else
            Me.m_IsRunning = CBool(ResourceBlob.ReadInt32(356))
            Button_Refresh()
        End If

    End Sub

    ''' <summary>
    ''' Scans every command-line argument, including the program path, for three case-insensitive
    ''' prefixes. It keeps the text after a separator plus a stored offset. The category and
    ''' interval values are lowercased but the path is not. A repeated argument makes Dictionary.Add
    ''' throw.
    ''' </summary>
    Private Function ReadModulePropertiesDS() As Dictionary(Of String, String)
        Dim ret As New Dictionary(Of String, String)
        Dim argValue As String = ""
        Dim argv() As String = Environment.GetCommandLineArgs
        For Each arg In argv
            If arg.ToLower.StartsWith(StringTable.ReadString(292)) Then
                argValue = arg.Substring(arg.IndexOf(StringTable.ReadString(307)) + ResourceBlob.ReadInt32(364))
                ret.Add(StringTable.ReadString(310), argValue)
            End If
            If arg.ToLower.StartsWith(StringTable.ReadString(321)) Then
                argValue = (arg.Substring(arg.IndexOf(StringTable.ReadString(307)) + ResourceBlob.ReadInt32(368))).ToLower
                ret.Add(StringTable.ReadString(334), argValue)
            End If
            If arg.ToLower.StartsWith(StringTable.ReadString(343)) Then
                argValue = (arg.Substring(arg.IndexOf(StringTable.ReadString(307)) + ResourceBlob.ReadInt32(372))).ToLower
                ret.Add(StringTable.ReadString(366), argValue)
            End If
        Next
        Return ret
    End Function

    Private Function AssemblyResolve(ByVal sender As Object, ByVal args As ResolveEventArgs) As System.Reflection.Assembly
        'This handler is called only when the common language runtime tries to bind to the assembly and fails.

        Try
            Dim searchDirectories() As String
            Dim strTempAssmbPath As String = ""
            Dim strPremDir As String = ""

            ' Keeps one part of the requested display name to use as the file name to probe.
            Dim assemblyName As String = args.Name.Split(ChrW(ResourceBlob.ReadInt32(388)))(ResourceBlob.ReadInt32(392))
            ' Names with this prefix are not searched; returning Nothing lets the runtime report
            ' the original binding failure.
            If assemblyName.StartsWith(StringTable.ReadString(385)) Then Return Nothing

            ' Two possible directories
            strTempAssmbPath = Environment.GetEnvironmentVariable(StringTable.ReadString(400)) & StringTable.ReadString(429)

            ' The second candidate directory is derived from the first by string replacement and
            ' is searched first.
            strPremDir = strTempAssmbPath
            strPremDir = strPremDir.Replace(StringTable.ReadString(438), StringTable.ReadString(471))

            searchDirectories = New String() {strPremDir, strTempAssmbPath}
            For Each strTempDirectory As String In searchDirectories
                Dim filename = strTempDirectory & StringTable.ReadString(504) & assemblyName & StringTable.ReadString(507)
                If System.IO.File.Exists(filename) Then
                    'Load the assembly from the specified path.
                    Dim MyAssembly = System.Reflection.Assembly.LoadFrom(filename)
                    'Return the loaded assembly.
                    Return MyAssembly
                End If
            Next
        Catch
            ' Any error while probing or loading is turned into Nothing, so the runtime raises its
            ' usual load failure instead.
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' While BtnHide is in one stored visibility state, typing is ignored and the buffer is
    ''' cleared. Otherwise keys in three ranges append their names, and the last two ranges drop a
    ''' leading part of the key name first.
    ''' </summary>
    Private Sub Window_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyUp
        If BtnHide.Visibility = CType(ResourceBlob.ReadInt32(416), Visibility) Then
            m_LastKey = ""
        Else
            If e.Key >= CType(ResourceBlob.ReadInt32(420), Key) And e.Key <= CType(ResourceBlob.ReadInt32(428), Key) Then
                m_LastKey = m_LastKey & e.Key.ToString
            End If
            If e.Key >= CType(ResourceBlob.ReadInt32(436), Key) And e.Key <= CType(ResourceBlob.ReadInt32(444), Key) Then
                m_LastKey = m_LastKey & e.Key.ToString.Substring(ResourceBlob.ReadInt32(452))
            End If
            If e.Key >= CType(ResourceBlob.ReadInt32(456), Key) And e.Key <= CType(ResourceBlob.ReadInt32(464), Key) Then
                m_LastKey = m_LastKey & e.Key.ToString.Substring(ResourceBlob.ReadInt32(472))
            End If

            ' EndsWith lets the sequence be typed after any other keys. The buffer keeps growing
            ' until BtnHide_Click or the visibility branch above clears it.
            If m_LastKey.EndsWith(m_UnlockSequence) Then
                BtnHide.Visibility = CType(ResourceBlob.ReadInt32(476), Visibility)
                BtnFileDecrypt.Visibility = CType(ResourceBlob.ReadInt32(480), Visibility)
            Else
                BtnHide.Visibility = CType(ResourceBlob.ReadInt32(484), Visibility)
                BtnFileDecrypt.Visibility = CType(ResourceBlob.ReadInt32(488), Visibility)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns both hidden buttons to their stored states and clears the buffer, so the full
    ''' sequence must be typed again.
    ''' </summary>
    Private Sub BtnHide_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnHide.Click
        BtnHide.Visibility = CType(ResourceBlob.ReadInt32(492), Visibility)
        BtnFileDecrypt.Visibility = CType(ResourceBlob.ReadInt32(496), Visibility)
        m_LastKey = ""
    End Sub

    ''' <summary>
    ''' Clears the top-level files of the temporary folder, then writes a decrypted copy of every
    ''' report file there under the same relative name. Decryption uses SnapshotWindow.Decrypt with
    ''' m_pass.
    ''' </summary>
    Private Sub BtnFileDecrypt_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnFileDecrypt.Click
        Me.Cursor = Cursors.Wait
        Dim decryptedText As String
        If Directory.Exists(m_TmpFolder) Then

            Dim filesDec = Directory.GetFiles(m_TmpFolder)
            For Each Filedec In filesDec
                File.Delete(Filedec)
            Next
        Else
            System.IO.Directory.CreateDirectory(m_TmpFolder)
        End If
        Dim reportFiles() As String = System.IO.Directory.GetFiles(m_ReportFolder)

        For Each filePath In reportFiles
            decryptedText = m_dialog.Decrypt(filePath, m_pass)
            'Write the string to a file.
            Dim writer As System.IO.StreamWriter
            ' The output name keeps the part of the report path after m_ReportFolder. The append
            ' flag comes from a stored value.
            writer = New System.IO.StreamWriter(m_TmpFolder & filePath.Substring(m_ReportFolder.Length), CBool(ResourceBlob.ReadInt32(512)))
            writer.WriteLine(decryptedText)
            writer.Close()
            writer.Dispose()
            writer = Nothing
        Next
        Me.Cursor = Nothing
        MessageBox.Show(StringTable.ReadString(516))
    End Sub

    ''' <summary>
    ''' Resets every progress position, drops the object-model references, and disposes the object
    ''' manager and SnapshotWindow if they were created. Construction can end early, so either may
    ''' still be Nothing.
    ''' </summary>
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        For Each key In m_AspectsCategories.Keys
            If m_AspectCategoriesProgress.ContainsKey(key) Then
                m_AspectCategoriesProgress.Item(key) = ResourceBlob.ReadInt32(520)
            End If
        Next
        m_abbSystem = Nothing
        m_abbSystems = Nothing
        Me.m_Aspect = Nothing
        Me.m_abbAspects = Nothing
        If Not m_manager Is Nothing Then m_manager.Dispose()
        If Not m_dialog Is Nothing Then m_dialog.Dispose()
    End Sub

End Class

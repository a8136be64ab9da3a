Imports XLImport
Imports Microsoft.Office.Interop
Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Security.Cryptography
Imports System.Text


Public Class SpreadsheetAuditorApp

    Dim ErrorFile As String
    Dim lclTrans As New FormulaTranslator
    Dim lclPreferencesFileName As String
    Dim Prefs As New QuateVan
    Dim lclApplicationPath As String
    Dim lclApplicationDataPath As String
    Dim WithEvents lclStartupTimer As New Timer
    Dim lclStartupCounter As Integer = 0

    ' ***********************************************************************
    ' The following are used for the registration procedure
    Dim rgsFileName As String = "ssard2.gba"
    Dim rgsValidChars As String = "0123456789ABCDEFGHJKLMNPQRTUVWXY"

    Dim rgsuser As String = ""
    Dim rgsKey As String = ""
    Dim rgsDate As Date

    Dim AdminPassword As String = ""

    ''' <summary>
    ''' The IV, salt and passphrase, together with the iteration count of 2, the 16-byte key and CBC
    ''' mode, must be identical in EncryptString and DecryptString. Changing any of them makes an
    ''' existing registration file unreadable and triggers the reset in GetRegistrationInfo.
    ''' </summary>
    Dim encryptInitVector As String = "IV_PLACEHOLDER16"
    Dim encryptSaltValues As String = "SALT_PLACEHOLDER"
    Dim encryptPassPhrase As String = "PASSPHRASE_PLACEHOLDER"

    Dim lclMainFile As XLFile = Nothing
    Dim lclCompareFile As XLFile = Nothing

    Dim lclCtrl As Boolean = False
    Dim lastWindowState As System.Windows.Forms.FormWindowState

    Dim xlApp As Excel.Application = Nothing

    Private Sub SpreadsheetAuditorApp_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Try
            lclStartupTimer.Interval = 100
            lclStartupTimer.Start()

            ' Get the current application directory path in case there is anything else needed from that directory.
            lclApplicationPath = My.Application.Info.DirectoryPath

            ' Get the local AppData Common path
            lclApplicationDataPath = CreateCommonDataPath()
            ErrorFile = Path.Combine(lclApplicationDataPath, "SSAAppErrors.log")

            ' Get the current user preferences file info
            lclPreferencesFileName = Path.Combine(lclApplicationDataPath, "SSAApp.gbp")
            Prefs.Load(lclPreferencesFileName)
            Me.Left = Prefs.WindowLeft
            Me.Top = Prefs.WindowTop
            Me.Width = Prefs.WindowWidth
            Me.Height = Prefs.WindowHeight

            If Prefs.WindowMaximized Then
                Me.WindowState = FormWindowState.Maximized
            Else
                Me.WindowState = FormWindowState.Normal
            End If

            ' The default audit settings; the toolbar's handlers pass them on to the grid
            TSPrecedentsLevels.Value = Prefs.PrecedentsLevel
            TSDependentsLevels.Value = Prefs.DependentsLevel
            TSPrecedentsGrouped.Checked = Prefs.GroupPrecedents
            TSDependentsGrouped.Checked = Prefs.GroupDependents

            OpenFileDialog1.Filter = "All Excel Files (*.xlsx; *.xlsm; *.xlsb; *.xls)|*.xlsx; *.xlsm; *.xlsb; *.xls|All Files (*.*)|*.*"
            OpenFileDialog1.InitialDirectory = Prefs.DefaultDirectory

            PictureBox1.Visible = True
            lclGRID.Visible = False


            ' get the registration Info and set up the Info Panel with it; an expired trial shows
            ' the panel below
            GetRegistrationInfo()
            SetupInfoPanel()
            If isRegistered Then
                TSOpen.Enabled = True
                TSCompare.Enabled = True
                TSOptions.Enabled = True
                TSRefresh.Enabled = True

                ' See if there are any files passed in via a command line
                ' The first argument is always the application file name, so we check
                ' to see if there are any additional arguments passed.
                OpenCommandLineFiles()
            Else
                lclStartupTimer.Stop()
                TSOpen.Enabled = False
                TSCompare.Enabled = False
                TSOptions.Enabled = False
                TSRefresh.Enabled = False
                Me.AllowDrop = False
                lclGRID.AllowDrop = False
                Panel1.Visible = True
            End If

        Catch ex As Exception
            Dim eh As New ErrorHandler(ErrorFile, "Application.Load", ex.Message, "", False)
        End Try
    End Sub

    Private Function CreateCommonDataPath() As String
        ' Add the common file path and make sure it exists
        Dim lclPath As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        If Not Directory.Exists(lclPath) Then
            Directory.CreateDirectory(lclPath)
        End If

        lclPath = IO.Path.Combine(lclPath, "VelreRen")
        If Not Directory.Exists(lclPath) Then

            ' Create a SID object that represents the Users S-1-5-32-545 group.
            ' None is specified as the relative identifier domain.
            Dim usersSid As SecurityIdentifier = New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing)

            ' Access rule granted to the Users group.
            Dim usersAccessRule As FileSystemAccessRule = New FileSystemAccessRule(usersSid,
                    CType(328574, FileSystemRights), AccessControlType.Allow)

            ' The Users access rule is added only when this call creates the folder. A folder that
            ' already exists keeps whatever ACL it has.
            Dim dInfo As DirectoryInfo = Directory.CreateDirectory(lclPath)
            Try
                Dim dSecurity As DirectorySecurity = dInfo.GetAccessControl()
                Dim isModified As Boolean = False
                dSecurity.ModifyAccessRule(AccessControlModification.Add, usersAccessRule, isModified)
                dInfo.SetAccessControl(dSecurity)
            Catch ex As PlatformNotSupportedException
                ' Mono has no access control lists; the folder keeps the file system's own rights.
            End Try

        End If
        Return lclPath
    End Function

    Private Sub OpenCommandLineFiles()
        ' See if there are any files passed in via a command line
        ' The first argument is always the application file name, so we check
        ' to see if there are any additional arguments passed.
        Dim cmdArgs As String() = Environment.GetCommandLineArgs()
        ' Index 0 is the program itself. If the main file does not exist, nothing is shown. If
        ' only the compare file is missing, the main file is shown alone. Extensions are not
        ' checked on this path.
        Select Case cmdArgs.Length
            Case 0, 1
                'No files passed in
            Case 2
                '1 file passed in
                Dim MainFileName As String = cmdArgs(1)
                If System.IO.File.Exists(MainFileName) Then
                    ShowGrid(MainFileName)
                End If
            Case Else
                '2 files passed in
                ' There may be more as well but we will ignore them
                Dim MainFileName As String = cmdArgs(1)
                Dim CompareFileName As String = cmdArgs(2)
                If System.IO.File.Exists(MainFileName) Then
                    If System.IO.File.Exists(CompareFileName) Then
                        ShowGrid(MainFileName, CompareFileName)
                    Else
                        ShowGrid(MainFileName)
                    End If
                End If
        End Select
    End Sub

    Private Sub SpreadsheetAuditorApp_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Try
            If xlApp IsNot Nothing Then
                xlApp.Quit()
            End If
        Catch ex As Exception
            Dim eh As New ErrorHandler(ErrorFile, "Application.FormClosing", ex.Message, "", False)
        End Try
    End Sub

    Private Sub SetupInfoPanel()
        VersionLabel.Text = "Version " & My.Application.Info.Version.ToString
        CopyrightLabel.Text = My.Application.Info.Copyright.ToString

        ' This centres the panel horizontally. For example, a form width of 1132 and a panel width
        ' of 241 give 566 - 120.5 = 445.5, which rounds to even as 446.
        Panel1.Left = Me.Width / 2 - Panel1.Width / 2

        If ValidKey(rgsKey, rgsuser) Then
            RegLabel.Text = "Registered"
            RegLabel.ForeColor = Color.Green
        Else
            ' everybody gets a 10 day trial except this one that got caught in the promotion logic error.
            Dim lclDays As Integer = 10
            If rgsKey = "20 Day Extension" Then
                lclDays = 30
            End If

            Dim lclExpirationDate As Date = DateAdd(DateInterval.Day, lclDays, rgsDate)
            ' For DateInterval.Day the week arguments play no part. If the install date plus 10
            ' days is today, this gives 0 and shows "0 days left", while isRegistered still
            ' returns True.
            Dim lclDaysLeft As Integer = DateDiff(DateInterval.Day, Today, lclExpirationDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
            If lclDaysLeft < 0 Then
                RegLabel.Text = "Trial Period has expired."
                RegLabel.ForeColor = Color.Red
            Else
                RegLabel.Text = CStr(lclDaysLeft) & " days left in Trial Period."
                RegLabel.ForeColor = Color.Black
            End If
        End If
        Panel1.Visible = False
    End Sub

    Private Sub lclStartupTimer_Tick(ByVal sender As System.Object, _
                                    ByVal e As System.EventArgs) Handles lclStartupTimer.Tick
        lclStartupCounter += 1

        ' Total Time alloted is 5 (secs) * 10
        If lclStartupCounter > 50 Then
            Panel1.Visible = False
            lclStartupTimer.Stop()
        ElseIf lclStartupCounter > 5 Then
            ' Because the Panel Visible property doesn't seem to work until the application is totally loaded
            Panel1.Visible = True
        End If

    End Sub

#Region "Registration Module"

    ''' <summary>
    ''' A valid key is 25 characters: the first 9 are kept as given, and one character per MD5 byte
    ''' (16 bytes) is appended. Only the first 9 are hashed, together with the user name as UTF-16
    ''' text, so the same key fails under any other user name. The final comparison is
    ''' case-sensitive.
    ''' </summary>
    Private Function ValidKey(ByVal regKey As String, ByVal extraData As String) As Boolean
        ' Validates a registration key

        If regKey = "" Then Return False

        ' Check the string for valid length
        If regKey.Length < 10 Then Return False

        Dim encoder As UnicodeEncoding = New UnicodeEncoding
        Dim processed As String = regKey.Substring(0, 9)
        Dim hasher As MD5 = MD5.Create()

        ' holds the hash bytes
        Dim hash() As Byte = hasher.ComputeHash(encoder.GetBytes(processed & extraData))

        Dim n As Integer
        Dim validationKey As String = processed

        For n = 0 To hash.Length - 1
            ' The alphabet has 32 characters, and 256 is a multiple of 32, so each hash byte maps
            ' evenly. For example, byte 45 Mod 32 = 13, which picks "D".
            Dim m As Integer = hash(n) Mod rgsValidChars.Length
            validationKey = validationKey & rgsValidChars.Chars(m)
        Next

        Return validationKey.Equals(regKey)

    End Function

    ''' <summary>
    ''' The trial runs 10 days from the stored install date, or 30 days for the literal key "20 Day
    ''' Extension". That 16-character key can never pass ValidKey, so it only extends the trial. The
    ''' trial is still active on the expiration day itself because the test is &gt;=. This rule is
    ''' repeated in SetupInfoPanel and both places must change together.
    ''' </summary>
    Public ReadOnly Property isRegistered As Boolean
        Get
            Dim lclDays As Integer = 10
            If rgsKey = "20 Day Extension" Then
                lclDays = 30
            End If
            Dim lclExpirationDate As Date = DateAdd(DateInterval.Day, lclDays, rgsDate)
            Return (lclExpirationDate >= Today) Or ValidKey(rgsKey, rgsuser)
        End Get
    End Property

    Private Sub GetRegistrationInfo()

        Try
            'UserName, Product Key, and InstallDate
            Dim Reader As BinaryReader
            Dim commonPath As String = Path.Combine(System.Environment.GetFolderPath(
                                        Environment.SpecialFolder.CommonApplicationData), "VelreRen")
            ' The file holds BinaryWriter length-prefixed strings: the encrypted user, the
            ' encrypted key, the install date as plain short-date text, and optionally the
            ' encrypted admin password. This order must match SaveRegistrationInfo.
            Dim fs As IO.FileStream = File.Open(Path.Combine(commonPath, rgsFileName), FileMode.Open)
            Reader = New BinaryReader(fs)

            Dim EU As String = Reader.ReadString
            rgsuser = DecryptString(EU)
            Dim EK As String = Reader.ReadString
            rgsKey = DecryptString(EK)
            Dim ED As String = Reader.ReadString
            ' The date is read back with the current culture's short-date format, because it was
            ' written with Format "Short Date".
            rgsDate = DateValue(ED)

            ' The fourth string is written only when an admin password exists. Reading past the
            ' end of the file throws here and leaves the password empty.
            Try
                Dim EA As String = Reader.ReadString
                AdminPassword = DecryptString(EA)
            Catch ex As Exception
                AdminPassword = ""
            End Try
            Reader.Close()
            fs.Close()
        Catch ex As Exception
            ' The file doesn't exist repair it
            rgsDate = Today()
            rgsuser = ""
            rgsKey = ""
            SaveRegistrationInfo()
        End Try

    End Sub

    Private Sub SaveRegistrationInfo()


        Try
            Dim commonPath As String = Path.Combine(Environment.GetFolderPath(
                            Environment.SpecialFolder.CommonApplicationData), "VelreRen")
            ' File.Create truncates any existing file. The folder must already exist, which
            ' CreateCommonDataPath ensures during Load.
            Dim fs As IO.FileStream = File.Create(Path.Combine(commonPath, rgsFileName))
            Dim Writer As BinaryWriter = New BinaryWriter(fs)
            Writer.Write(EncryptString(rgsuser))
            Writer.Write(EncryptString(rgsKey))
            Writer.Write(Format(rgsDate, "Short Date"))
            ' The admin password is written only when set, which matches the optional fourth read
            ' in GetRegistrationInfo.
            If AdminPassword <> "" Then
                Writer.Write(EncryptString(AdminPassword))
            End If
            Writer.Close()
            fs.Close()
        Catch ex As Exception
            Dim eh As New ErrorHandler(ErrorFile, "SaveRegistrationInfo", ex.Message, rgsFileName, Prefs.NotifyErrors)
        End Try

    End Sub

    ''' <summary>
    ''' Returns Base64 ciphertext padded to whole 16-byte blocks. For example, a 5-byte UTF-8 string
    ''' becomes one 16-byte block and 24 Base64 characters.
    ''' </summary>
    Private Function EncryptString(ByVal S As String) As String

        Dim encString As String = String.Empty

        'Convert strings defining encryption key characteristics into byte arrays. 
        ' Let us assume that strings only contain ASCII codes.
        Dim initVectorBytes As Byte() = Encoding.ASCII.GetBytes(encryptInitVector)
        ' Rfc2898DeriveBytes throws if the salt is shorter than 8 bytes. The IV string must encode
        ' to 16 bytes to match Rijndael's default 128-bit block.
        Dim saltValueBytes As Byte() = Encoding.ASCII.GetBytes(encryptSaltValues)

        ' Convert our plaintext into a byte array
        Dim plainTextBytes As Byte() = Encoding.UTF8.GetBytes(S)

        ' First, we must create a password, from which the key will be derived.
        ' This password will be generated from the specified passphrase and 
        Dim password As Rfc2898DeriveBytes = New Rfc2898DeriveBytes(encryptPassPhrase, saltValueBytes, 2)

        ' Use the password to generate pseudo-random bytes for the encryption key.
        ' Specify the size of the key in bytes (128-bit key).
        Dim keyBytes As Byte() = password.GetBytes(128 \ 8)

        ' Create uninitialized Rijndael encryption object.
        Dim symmetricKey As RijndaelManaged = New RijndaelManaged
        symmetricKey.Mode = CipherMode.CBC

        ' Generate encryptor from the existing key bytes and initialization 
        ' vector. Key size will be defined based on the number of the key 
        Dim encryptor As ICryptoTransform = symmetricKey.CreateEncryptor(keyBytes, initVectorBytes)

        ' Define memory stream which will be used to hold encrypted data.
        Dim memoryStream As MemoryStream = New MemoryStream

        ' Define cryptographic stream used for encryption.
        Dim cryptoStream As CryptoStream = New CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write)

        ' Start encrypting.
        cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)

        ' Finish encrypting.
        cryptoStream.FlushFinalBlock()

        ' Convert our encrypted data from a memory stream into a byte array.
        Dim cipherTextBytes As Byte() = memoryStream.ToArray

        ' Close both streams.
        memoryStream.Close()
        ' cipherTextBytes was copied out after FlushFinalBlock, so closing the memory stream first
        ' loses nothing, and the crypto stream has no pending block left to write.
        cryptoStream.Close()

        ' Convert encrypted data into a base64-encoded string.
        encString = Convert.ToBase64String(cipherTextBytes)

        ' Return encrypted string.
        Return encString
    End Function

    Private Function DecryptString(ByVal S As String) As String

        'Convert strings defining encryption key characteristics into byte arrays. 
        Dim initVectorBytes As Byte() = Encoding.ASCII.GetBytes(encryptInitVector)
        Dim saltValueBytes As Byte() = Encoding.ASCII.GetBytes(encryptSaltValues)

        ' Convert our ciphertext into a byte array.
        Dim cipherTextBytes As Byte() = Convert.FromBase64String(S)

        ' First, we must create a password, from which the key will be 
        ' derived. This password will be generated from the specified 
        ' passphrase and salt value. The password will be created using
        Dim password As Rfc2898DeriveBytes = New Rfc2898DeriveBytes(encryptPassPhrase, saltValueBytes, 2)

        ' Use the password to generate pseudo-random bytes for the encryption
        ' key. Specify the size of the key in bytes (128-bit key).
        Dim keyBytes As Byte() = password.GetBytes(128 \ 8)

        ' Create uninitialized Rijndael encryption object.
        Dim symmetricKey As RijndaelManaged = New RijndaelManaged
        symmetricKey.Mode = CipherMode.CBC

        ' Generate decryptor from the existing key bytes and initialization 
        ' vector. Key size will be defined based on the number of the key 
        Dim decryptor As ICryptoTransform = symmetricKey.CreateDecryptor(keyBytes, initVectorBytes)

        ' Define memory stream which will be used to hold encrypted data.
        Dim memoryStream As MemoryStream = New MemoryStream(cipherTextBytes)

        ' Define cryptographic stream used for decryption.
        Dim cryptoStream As CryptoStream = New CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read)

        ' Since at this point we don't know what the size of decrypted data
        ' will be, allocate the buffer long enough to hold ciphertext;
        ' plaintext is never longer than ciphertext.Array holding plaintext
        ' bytes.

        Dim plainTextBytes As Byte() = New Byte(cipherTextBytes.Length) {}
        ' The buffer holds one byte more than the ciphertext. Only decryptedByteCount bytes are
        ' decoded, so the padding and spare bytes are dropped.
        Dim decryptedByteCount As Integer = cryptoStream.Read(plainTextBytes, 0, plainTextBytes.Length)

        ' Close both streams.
        memoryStream.Close()
        cryptoStream.Close()

        ' Convert decrypted data into a string. 
        ' Let us assume that the original plaintext string was UTF8-encoded.
        Dim cString As String = System.Text.Encoding.UTF8.GetString(plainTextBytes, 0, decryptedByteCount)

        ' Return decrypted string.
        Return cString
    End Function

#End Region

    Private Sub SpreadsheetAuditorApp_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter
        HandleDragEnter(e)
    End Sub

    Private Sub lclGRID_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles lclGRID.DragEnter
        HandleDragEnter(e)
    End Sub

    Private Sub lclGRID_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles lclGRID.DragDrop
        HandleDropFile(e)
    End Sub

    Private Sub SpreadsheetAuditorApp_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles MyBase.DragDrop
        HandleDropFile(e)
    End Sub

    Private Sub HandleDragEnter(ByVal e As System.Windows.Forms.DragEventArgs)
        ' Only allow dropped files that have the proper extensions
        Try
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                ' Assign the files to an array.
                Dim files() As String = CType(e.Data.GetData(DataFormats.FileDrop), String())
                ' Only the first dragged file decides the drop effect. If no file list is present,
                ' the effect stays unchanged.
                If isValidExtension(files(0)) Then
                    e.Effect = DragDropEffects.All
                Else
                    e.Effect = DragDropEffects.None
                End If
            End If
        Catch ex As Exception
            Dim eh As New ErrorHandler(ErrorFile, "HandleDragEnter", ex.Message, e.Data.GetFormats.ToString, False)
        End Try
    End Sub

    Private Sub HandleDropFile(ByVal e As System.Windows.Forms.DragEventArgs)
        Try
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                Dim files() As String = CType(e.Data.GetData(DataFormats.FileDrop), String())
                Select Case files.Count
                    Case 0
                        ' Do nothing
                    Case 1
                        ' See if this is a valid file name
                        If isValidExtension(files(0)) Then
                            ' Show the Audited File
                            ShowGrid(files(0))
                        End If
                    Case 2
                        ' With two files, the first in the drop list becomes the main file and the
                        ' second the compare file.
                        If isValidExtension(files(0)) And isValidExtension(files(1)) Then
                            ' Show gridwith compare file
                            ShowGrid(files(0), files(1))
                        End If
                    Case Else
                        ' More than two files are ignored
                End Select

            End If
        Catch ex As Exception
            Dim eh As New ErrorHandler(ErrorFile, "HandleDragDrop", ex.Message, e.Data.GetFormats.ToString, False)
        End Try
    End Sub

#Region "Top Buttons and Menus"

    Private Sub TSOpenFile_Click(sender As System.Object, e As System.EventArgs) Handles TSOpen.Click
        OpenFileDialog1.Title = "MAIN FILE OPEN"
        OpenFileDialog1.FileName = ""
        If OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            If isValidExtension(OpenFileDialog1.FileName) Then
                ShowGrid(OpenFileDialog1.FileName)
            End If
        End If
    End Sub

    Private Sub TSCompareFile_Click(sender As System.Object, e As System.EventArgs) Handles TSCompare.Click

        Dim lclMainFileName As String = ""

        ' If a main file is already loaded, it is converted again from its path. Cancelling the
        ' compare dialog, or choosing an unsupported file, reloads the main file alone and drops
        ' any earlier comparison.
        If lclMainFile Is Nothing Then
            ' Open the Main file first
            OpenFileDialog1.Title = "MAIN FILE OPEN"
            OpenFileDialog1.FileName = ""
            If OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
                If isValidExtension(OpenFileDialog1.FileName) Then
                    lclMainFileName = OpenFileDialog1.FileName
                Else
                    lclMainFileName = ""
                End If
            Else
                lclMainFileName = ""
            End If
        Else
            ' Just reprocess the same file
            lclMainFileName = lclMainFile.FileName
        End If

        If lclMainFileName <> "" Then
            OpenFileDialog1.Title = "COMPARE File Open"
            OpenFileDialog1.FileName = ""
            If OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
                If isValidExtension(OpenFileDialog1.FileName) Then
                    ShowGrid(lclMainFileName, OpenFileDialog1.FileName)
                Else
                    'Reprocess MainFile
                    ShowGrid(lclMainFileName)
                End If
            Else
                'Reprocess MainFile
                ShowGrid(lclMainFileName)
            End If
        End If

    End Sub


    Private Sub TSDependentsGrouped_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles TSDependentsGrouped.CheckedChanged
        lclGRID.GroupDependents = TSDependentsGrouped.Checked
    End Sub

    Private Sub TSPrecedentsGrouped_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles TSPrecedentsGrouped.CheckedChanged
        lclGRID.GroupPrecedents = TSPrecedentsGrouped.Checked
    End Sub

    Private Sub TSDependentsLevels_ValueChanged(sender As System.Object, e As System.EventArgs) Handles TSDependentsLevels.ValueChanged
        lclGRID.DependentsLevels = Convert.ToInt32(TSDependentsLevels.Value)
    End Sub

    Private Sub TSPrecedentsLevels_ValueChanged(sender As System.Object, e As System.EventArgs) Handles TSPrecedentsLevels.ValueChanged
        lclGRID.PrecedentsLevels = Convert.ToInt32(TSPrecedentsLevels.Value)
    End Sub

    Private Sub SpreadsheetAuditorApp_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' KeyPreview is set on the form, so these keys arrive before the focused control sees
        ' them. D1 and D2 are the top-row digit keys, so Ctrl+1 opens a file and Ctrl+2 opens a
        ' comparison, through their buttons, which do nothing while disabled.
        lclCtrl = e.Control

        Select Case e.KeyCode
            Case Keys.F1
                OpenHelpFile()
                e.Handled = True
            Case Keys.F5
                lclGRID.Refresh()
                e.Handled = True
            Case Keys.D1
                If lclCtrl Then
                    TSOpen.PerformClick()
                    e.Handled = True
                End If
            Case Keys.D2
                If lclCtrl Then
                    TSCompare.PerformClick()
                    e.Handled = True
                End If
        End Select
    End Sub

    Private Sub SpreadsheetAuditorApp_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        lclCtrl = e.Control
    End Sub

    Private Sub TSRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSRefresh.Click
        lclGRID.Refresh()
    End Sub

    Private Sub SpreadsheetAuditorApp_SizeChanged(sender As Object, e As System.EventArgs) Handles Me.SizeChanged
        ' This handles maximizing and un-maximizing
        Dim currentWindowState As FormWindowState = Me.WindowState
        ' Only a change of WindowState is handled here, such as maximizing or restoring. Ordinary
        ' resizing is handled by the Layout handler.
        If lastWindowState <> currentWindowState Then
            With lclGRID
                .Left = 2
                .Top = ToolStripContainer1.Height + 2
                .Width = Me.Width - 4
                ' The grid leaves 2 pixels on each side and 25 pixels at the bottom. For example,
                ' a form height of 600 with a 46-pixel tool strip gives a grid height of 529.
                .Height = Me.Height - ToolStripContainer1.Height - 25
                .Refresh()
            End With
            lastWindowState = currentWindowState
        End If
    End Sub

    Private Sub SpreadsheetAuditorApp_Layout(sender As Object, e As System.Windows.Forms.LayoutEventArgs) Handles Me.Layout

        ' This handles the actual window size changes so that users can refresh their view.

        With lclGRID
            .Left = 2
            .Top = ToolStripContainer1.Height + 2
            .Width = Me.Width - 4
            .Height = Me.Height - ToolStripContainer1.Height - 25
            .NewDraw(True)
        End With

        ' Reset the WindowPosition preference
        If Prefs IsNot Nothing Then
            With Prefs
                .WindowLeft = Me.Left
                .WindowTop = Me.Top
                .WindowHeight = Me.Height
                .WindowWidth = Me.Width
                .WindowMaximized = (Me.WindowState = FormWindowState.Maximized)
            End With
        End If

    End Sub


    Private Sub SpreadsheetAuditorApp_ResizeBegin(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeBegin
        ' Layout is held off while the user drags the border. ResumeLayout then runs one layout
        ' pass, and one NewDraw, at the end.
        Me.SuspendLayout()
    End Sub

    Private Sub SpreadsheetAuditorApp_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd
        Me.ResumeLayout()
    End Sub

    Private Sub ShowGrid(ByVal _MainFileName As String)
        Me.Cursor = Cursors.WaitCursor

        lclMainFile = GetXLFile(_MainFileName)
        lclCompareFile = Nothing

        If lclMainFile Is Nothing Then
            Me.Text = "Spreadsheet Auditor"
            PictureBox1.Visible = True
            lclGRID.Visible = False
        Else
            lclGRID.SetFileObjects(lclMainFile)
            If lclMainFile.hadErrors Then
                Me.Text = "Auditing " & lclMainFile.ShortFileName & " with errors"
            Else
                Me.Text = "Auditing " & lclMainFile.ShortFileName
            End If
            PictureBox1.Visible = False
            lclGRID.Visible = True
            lclGRID.Refresh()
        End If

        Me.Cursor = Cursors.Default
    End Sub

    Private Sub ShowGrid(ByVal _MainFileName As String, ByVal _CompareFileName As String)
        Me.Cursor = Cursors.WaitCursor

        lclMainFile = GetXLFile(_MainFileName)

        If lclMainFile Is Nothing Then
            Me.Text = "Spreadsheet Auditor"
            PictureBox1.Visible = True
            lclGRID.Visible = False
        Else

            ' The main file must be fully loaded before the compare file is converted. Both
            ' conversions reuse the same temporary XML name, and the second conversion deletes the
            ' first file.
            lclCompareFile = GetXLFile(_CompareFileName)
            If lclCompareFile Is Nothing Then
                lclGRID.SetFileObjects(lclMainFile)

                If lclMainFile.hadErrors Then
                    Me.Text = "Auditing " & lclMainFile.ShortFileName & " with errors"
                Else
                    Me.Text = "Auditing " & lclMainFile.ShortFileName
                End If


                PictureBox1.Visible = False
                lclGRID.Visible = True
                lclGRID.Refresh()
            Else
                lclGRID.SetFileObjects(lclMainFile, lclCompareFile)

                If lclMainFile.hadErrors Or lclCompareFile.hadErrors Then
                    Me.Text = "Comparing " & lclMainFile.ShortFileName & " to " & lclCompareFile.ShortFileName & " with errors"
                Else
                    Me.Text = "Comparing " & lclMainFile.ShortFileName & " to " & lclCompareFile.ShortFileName
                End If
                PictureBox1.Visible = False
                lclGRID.Visible = True
                lclGRID.Refresh()
            End If
        End If

        Me.Cursor = Cursors.Default
    End Sub


    Private Function isValidExtension(ByVal _FileName As String) As Boolean

        ' GetExtension returns the extension with its leading dot, so "Book1.xlsm" gives ".xlsm".
        ' The test ignores case, so "Book1.XLSX" is accepted too.
        Select Case System.IO.Path.GetExtension(_FileName).ToLower
            Case ".xlsx", "xlsx", ".xlsb", "xlsb", ".xlsm", "xlsm", "xls", ".xls"
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Function GetXLFile(ByVal FileName As String) As XLFile
        ' A workbook that Excel cannot open gives Nothing
        Try
            Dim lclXMLFile As String = CreateXMLFile(FileName)
            Dim lclFile As XLFile = New XLFile
            lclFile.ErrorFile = ErrorFile
            lclFile.Load(lclXMLFile, FileName)
            Return lclFile
        Catch ex As Exception
            Dim eh As New ErrorHandler(ErrorFile, "GetXLFile", ex.Message, FileName, Prefs.NotifyErrors)
            Return Nothing
        End Try

    End Function

    Private Function CreateXMLFile(ByVal XLSFile As String) As String
        Dim xlBook As Excel.Workbook
        Dim xlFileName As String = GetNextTempFileName()

        ' A single Excel instance is created on first use, reused for every later conversion, and
        ' quit in FormClosing.
        If xlApp Is Nothing Then
            xlApp = New Excel.Application
            xlApp.Visible = True
            xlApp.WindowState = Excel.XlWindowState.xlNormal
        End If

        xlApp.DisplayAlerts = False
        ' The workbook opens read-only without updating links and is closed without saving, so the
        ' source file is never written. DisplayAlerts is False so that SaveAs overwrites without a
        ' prompt.
        xlBook = xlApp.Workbooks.Open(XLSFile, False, True)
        ' The workbook is closed even when the conversion fails.
        Try
            xlBook.SaveAs(xlFileName, Excel.XlFileFormat.xlXMLSpreadsheet)
        Finally
            xlBook.Close(False)
        End Try
        xlApp.WindowState = Excel.XlWindowState.xlMinimized

        Return xlFileName

    End Function

    Private Function GetNextTempFileName() As String
        Dim versionInt As Integer = 1
        Try
            ' The fixed temporary name is reused and the previous copy deleted. If the delete
            ' throws, for example because the file is still open, the next free name
            ' SSATemp_1.xml, SSATemp_2.xml and so on is returned instead.
            If (File.Exists(Path.Combine(lclApplicationDataPath, "SSATemp.xml"))) Then
                ' Delete this file
                System.IO.File.Delete(Path.Combine(lclApplicationDataPath, "SSATemp.xml"))
            End If
            Return Path.Combine(lclApplicationDataPath, "SSATemp.xml")
        Catch ex As Exception
            Dim newFileName As String = Path.Combine(lclApplicationDataPath, "SSATemp_")
            Do While File.Exists(newFileName & CStr(versionInt) & ".xml")
                versionInt += 1
            Loop
            Return newFileName & CStr(versionInt) & ".xml"
        End Try
    End Function


    Private Sub TSOptions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSOptions.Click
        OpenOptionsDlg()
    End Sub

    Private Sub OpenOptionsDlg()
        Dim lclOptionsDlg As New OptionsDlg
        lclOptionsDlg.Preferences = Prefs
        Dim lclResult As DialogResult = lclOptionsDlg.ShowDialog
        If lclResult = Windows.Forms.DialogResult.OK Then
            ' Prefs is replaced by the dialog's object, and the current window bounds are copied
            ' into it before saving.
            Prefs = lclOptionsDlg.Preferences
            ' Save the Visible and Column preferences that may have been changed in the gridForm
            Prefs.WindowLeft = Me.Left
            Prefs.WindowTop = Me.Top
            Prefs.WindowHeight = Me.Height
            Prefs.WindowWidth = Me.Width
            If Me.WindowState = FormWindowState.Maximized Then
                Prefs.WindowMaximized = True
            Else
                Prefs.WindowMaximized = False
            End If
            Prefs.Save(lclPreferencesFileName)
        End If
        lclOptionsDlg.Dispose()
    End Sub

    Private Sub TSAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSAbout.Click
        OpenAboutDlg()
    End Sub

    Private Sub OpenAboutDlg()
        Dim lclAboutDlg As New NewAbout
        lclAboutDlg.RegisteredUser = rgsuser
        lclAboutDlg.RegistrationKey = rgsKey
        lclAboutDlg.InstallDate = rgsDate
        lclAboutDlg.ShowDialog()

        ' The registration is saved only when the user name or key changed. The install date is
        ' then taken from the dialog as well.
        If lclAboutDlg.RegisteredUser <> rgsuser Or lclAboutDlg.RegistrationKey <> rgsKey Then
            rgsKey = lclAboutDlg.RegistrationKey
            rgsuser = lclAboutDlg.RegisteredUser
            rgsDate = lclAboutDlg.InstallDate
            SaveRegistrationInfo()
        End If
        lclAboutDlg.Dispose()

    End Sub

    Private Sub TSHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSHelp.Click
        OpenHelpFile()
    End Sub

    ' Force this to be a PDF file...
    Dim hlpFileName As String = "Spreadsheet Auditor Help - Stand-alone Version.pdf"
    Public Sub OpenHelpFile()
        ' Check to see if there is a help file in the app directory
        Dim Filename As String = Path.Combine(lclApplicationPath, hlpFileName)
        ' The PDF opens through its shell file association. If the file is absent, nothing
        ' happens.
        If IO.File.Exists(Filename) Then
            Dim HProcess As New System.Diagnostics.Process
            HProcess.StartInfo.FileName = Filename
            HProcess.StartInfo.WindowStyle = ProcessWindowStyle.Normal
            Try
                HProcess.Start()
            Catch ex As System.ComponentModel.Win32Exception
                ' Mono cannot open a document through the shell; the desktop's opener does it.
                Process.Start("xdg-open", """" & Filename & """")
            End Try
        End If

    End Sub

#End Region

End Class

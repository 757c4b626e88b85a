Imports PRILATEC.D2XX_imports
Imports PRILATEC.D2XX_mod
Imports System.IO
Imports System.Reflection
Imports O2S.Components.PDF4NET
Imports O2S.Components.PDF4NET.Graphics
Imports O2S.Components.PDF4NET.Graphics.Fonts
Imports O2S.Components.PDF4NET.Graphics.Shapes

''' <summary>
''' Members of a VB Module are shared and reachable unqualified from the whole project, so the
''' colours, instances and handles declared below act as application-wide state. Their initialisers
''' run in textual order the first time the module is touched.
''' </summary>
Module colourandconnect

#Region "Network security"
    ' Credential handling
    Public Declare Function NTLMSetUserInfo Lib "Ntlmssp.dll" (ByVal pszUser As String, ByVal pszPassword As String) As Boolean

    ''' <summary>
    ''' Like NTLMSetUserInfo above, this is a plain Declare with no Ansi or Unicode modifier, so VB
    ''' marshals the string arguments as ANSI. The Boolean it returns is whatever the native entry
    ''' point reports.
    ''' </summary>
    Public Declare Function NTLMDeleteUser Lib "Ntlmssp.dll" (ByVal pszUser As String) As Boolean

#End Region

#Region "Colours and brushes"
    ' Colour scheme
    ' JALTELIO colours
    Public COLOUR_PALETTE_XYLEMBLUE As Color = Color.FromArgb(0, 133, 173)
    Public COLOUR_PALETTE_XYLEMGREEN As Color = Color.FromArgb(0, 154, 68)
    Public COLOUR_PALETTE_XYLEMPURPLE As Color = Color.FromArgb(97, 94, 155)

    Public COLOUR_PALETTE_PANTONE152C As Color = Color.FromArgb(229, 114, 0)
    Public COLOUR_PALETTE_PANTONE193C As Color = Color.FromArgb(191, 13, 62)
    Public COLOUR_PALETTE_PANTONE7531C As Color = Color.FromArgb(122, 104, 85)

    Public COLOUR_PALETTE_FLINTGREY As Color = Color.FromArgb(131, 131, 133)
    Public COLOUR_PALETTE_GOOSEGREY As Color = Color.FromArgb(176, 176, 174)
    Public COLOUR_PALETTE_LIGHTGREY As Color = Color.FromArgb(218, 216, 214)
    Public COLOUR_PALETTE_FLINTGREY_DOWN As Color = Color.FromArgb(88, 88, 90)
    Public COLOUR_PALETTE_FLINTGREY_DISABLED As Color = Color.FromArgb(165, 166, 165)

    ''' <summary>
    ''' The button and header colours copy palette values. Color is a structure, so each alias holds
    ''' its own copy, and reassigning a palette field at run time does not change them. Module
    ''' initialisers run top to bottom, so the palette lines must stay above these aliases;
    ''' otherwise the aliases would read Color.Empty.
    ''' </summary>
    Public COLOUR_BUTTON_RED As Color = COLOUR_PALETTE_PANTONE193C
    Public COLOUR_BUTTON_ORANGE As Color = COLOUR_PALETTE_PANTONE152C
    Public COLOUR_BUTTON_GREEN As Color = COLOUR_PALETTE_XYLEMGREEN
    Public COLOUR_BUTTON_BLUE As Color = COLOUR_PALETTE_XYLEMBLUE
    Public COLOUR_BUTTON_PURPLE As Color = COLOUR_PALETTE_XYLEMPURPLE

    ''' <summary>
    ''' Buttons A to D hold the same grey for each state (up, down and disabled), but each is a
    ''' separate field. Assigning one of them changes only that button's colour.
    ''' </summary>
    Public COLOUR_BUTTON_A_UP As Color = COLOUR_PALETTE_FLINTGREY
    Public COLOUR_BUTTON_B_UP As Color = COLOUR_PALETTE_FLINTGREY
    Public COLOUR_BUTTON_C_UP As Color = COLOUR_PALETTE_FLINTGREY
    Public COLOUR_BUTTON_D_UP As Color = COLOUR_PALETTE_FLINTGREY

    Public COLOUR_BUTTON_A_DOWN As Color = COLOUR_PALETTE_FLINTGREY_DOWN
    Public COLOUR_BUTTON_B_DOWN As Color = COLOUR_PALETTE_FLINTGREY_DOWN
    Public COLOUR_BUTTON_C_DOWN As Color = COLOUR_PALETTE_FLINTGREY_DOWN
    Public COLOUR_BUTTON_D_DOWN As Color = COLOUR_PALETTE_FLINTGREY_DOWN

    Public COLOUR_BUTTON_A_DISABLED As Color = COLOUR_PALETTE_FLINTGREY_DISABLED
    Public COLOUR_BUTTON_B_DISABLED As Color = COLOUR_PALETTE_FLINTGREY_DISABLED
    Public COLOUR_BUTTON_C_DISABLED As Color = COLOUR_PALETTE_FLINTGREY_DISABLED
    Public COLOUR_BUTTON_D_DISABLED As Color = COLOUR_PALETTE_FLINTGREY_DISABLED

    ''' <summary>
    ''' Success, warning and danger reuse the same palette entries as the green, orange and red
    ''' buttons. Background and service use fixed framework colours instead.
    ''' </summary>
    Public COLOUR_HEADER_SUCCESS As Color = COLOUR_PALETTE_XYLEMGREEN
    Public COLOUR_HEADER_WARNING As Color = COLOUR_PALETTE_PANTONE152C
    Public COLOUR_HEADER_DANGER As Color = COLOUR_PALETTE_PANTONE193C
    Public COLOUR_HEADER_BACKGROUND As Color = Color.Black
    Public COLOUR_HEADER_SERVICE As Color = Color.Purple

    ' Standard brushes
    Public stdbrushwhite As New SolidBrush(Color.White)
    ''' <summary>
    ''' These brushes are single module-wide objects shared by every drawing routine. Code that
    ''' disposes or changes one affects every other caller.
    ''' </summary>
    Public stdbrushblack As New SolidBrush(Color.Black)
#End Region

#Region "User customisable usb stick"
    ''' <summary>
    ''' These instances are created on first access to the module. The keyboard layout constructor
    ''' reads the registry at that moment, so a registry failure there surfaces as a
    ''' type-initialisation error for the whole module.
    ''' </summary>
    Public usbdisk As New classUSBDisk
    Public pdfoutput As New classpdfoutput
    Public keyboardlayouts As New classkeyboardlayouts

    Public ftdi As New D2XX_mod.classFTD2XX
    ''' <summary>
    ''' A handle value of 0 means no open device. openprinterconnection and opencsvconnection test
    ''' for 0, call ftdi_reconnectdevices, and then test the handle again to decide whether the port
    ''' is usable.
    ''' </summary>
    Public ftdi_com_handle As Long = 0
    Public ftdi_print_handle As Long = 0
    Public ftdi_rfm_handle As Long = 0

    ''' <summary>
    ''' Builds a list of installed keyboard layouts from HKLM and finds which one the current user's
    ''' Preload key names. Names are stored lower-cased, so lookups by description ignore case.
    ''' </summary>
    Public Class classkeyboardlayouts
        ''' <summary>
        ''' Pairs a display name (the lower-cased "Layout Text" value) with its code, which is the
        ''' registry subkey name under Layouts. setselected writes that code back to Preload.
        ''' </summary>
        Public Class classkeyboardlayout
            Public name As String
            Public code As String

            Public Sub New(ByVal _name As String, ByVal _code As String)
                name = _name
                code = _code
            End Sub
        End Class

        ''' <summary>
        ''' _available is filled in the order the registry enumerates subkeys. Its index is the
        ''' value used by selectedindex and the position returned by available().
        ''' </summary>
        Private _available As New List(Of classkeyboardlayout)
        ''' <summary>
        ''' selected stays "unknown" and selectedindex stays -1 when no layout code matches the
        ''' Preload value.
        ''' </summary>
        Public selected As String = "unknown"
        Public selectedindex As Integer = -1

        Public Sub New()
            Dim keys() As String
            Dim layoutcodes() As String
            Dim key As Microsoft.Win32.RegistryKey

            ' Opens the key read-only. Each subkey name is taken as a layout code, and that same
            ' code is later compared against the Preload value.
            key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("System\CurrentControlSet\Control\Layouts", False)
            layoutcodes = key.GetSubKeyNames

            ReDim keys(layoutcodes.Length)

            ' keys, layoutcodes and _available share the same index k. That lets the Preload loop
            ' below take both the name and the index from one position.
            For k = 0 To layoutcodes.Count - 1
                key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("System\CurrentControlSet\Control\Layouts\" & layoutcodes(k), False)
                keys(k) = key.GetValue("Layout Text")
                ' Note that in Win10 there seem to be both uk and us variants set at 409 in the registry, picking no 12. U/s in the list
                ' the value that stupidly is not in the physical list means we get us keyboard mode even though set for UK!
                keys(k) = keys(k).ToLower
                _available.Add(New classkeyboardlayout(keys(k), layoutcodes(k)))
            Next

            Dim codeno As String

            ' GetValue("") reads the key's default (unnamed) value. That value is compared with
            ' each layout code as an exact string.
            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("keyboard layout\Preload", False)
            codeno = key.GetValue("")

            ' The loop has no Exit For, so if a code appeared twice the last match wins. With no
            ' match, the "unknown" and -1 defaults remain.
            For k = 0 To layoutcodes.Count - 1
                If layoutcodes(k) = codeno Then
                    selected = keys(k)
                    selectedindex = k
                End If
            Next
        End Sub

        ''' <summary>
        ''' Matches against the lower-cased argument, so "English" and "english" find the same
        ''' entry. The loop has no early exit, so the last duplicate name wins. The Preload default
        ''' value is then rewritten with the chosen code. If nothing matches, selectedindex keeps
        ''' its previous value and that earlier entry's code is written again.
        ''' </summary>
        Public Sub setselected(ByVal selecteddesc As String)
            Dim key As Microsoft.Win32.RegistryKey

            For k = 0 To _available.Count - 1
                If _available(k).name = selecteddesc.ToLower Then
                    selectedindex = k
                    selected = _available(k).name
                End If
            Next

            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("keyboard layout\Preload", True)
            key.SetValue("", _available(selectedindex).code)
        End Sub

        ''' <summary>
        ''' Returns a fresh array of names in the same order as _available. An index into this array
        ''' can therefore be compared directly with selectedindex.
        ''' </summary>
        Public Function available() As String()
            Dim names(_available.Count - 1) As String

            For k = 0 To _available.Count - 1
                names(k) = _available(k).name
            Next

            Return names
        End Function
    End Class

    ''' <summary>
    ''' Treats removable storage as root folders named USBDisk* or USBStick*. It moves or copies
    ''' PDFs, writes and lists database backups, restores or clones databases, and copies update
    ''' files. Most operations call singleusbdiskname for the path and require noofusbdisks to
    ''' report exactly one.
    ''' </summary>
    Public Class classUSBDisk
        ''' <summary>
        ''' Stays -1 until noofusbdisks runs with updatelast set. After that it holds the last count
        ''' taken.
        ''' </summary>
        Public lastnoofusbdisks As Integer = -1

        ''' <summary>
        ''' Like "?USBDisk*" lets ? match the leading backslash of FullName, so "\USBDisk2" matches
        ''' and "\Temp" does not. A folder counts only if listing its files succeeds, so a mount
        ''' whose listing throws is left out.
        ''' </summary>
        Public Function noofusbdisks(Optional ByVal updatelast As Boolean = True) As Integer
            ' \USBDisk* or \USBStick*
            Dim di As New DirectoryInfo("\")
            Dim dirs() As DirectoryInfo
            Dim discount As Integer = 0
            Dim files() As String

            dirs = di.GetDirectories()
            For Each diTemp As DirectoryInfo In dirs
                If (((diTemp.FullName) Like "?USBDisk*") Or ((diTemp.FullName) Like "?USBStick*")) = True Then
                    Try
                        files = System.IO.Directory.GetFiles(diTemp.FullName)
                        discount += 1
                    Catch ex As Exception

                    End Try
                End If
            Next

            ' With updatelast False, the count is returned without overwriting lastnoofusbdisks. A
            ' caller can then compare a fresh count against the recorded one.
            If updatelast Then
                lastnoofusbdisks = discount
            End If

            Return discount
        End Function

        ''' <summary>
        ''' Counts matching folders without probing them, requires exactly one, and only then tries
        ''' a file listing. usbdiskname is assigned only on success. With two sticks, or one
        ''' unreadable stick, it returns False and leaves the caller's string as it was; callers
        ''' start that string as "".
        ''' </summary>
        Public Function singleusbdiskname(ByRef usbdiskname As String) As Boolean
            Dim di As New DirectoryInfo("\")
            Dim dirs() As DirectoryInfo
            Dim discount As Integer = 0
            Dim files() As String
            Dim foundusbdiskname As String = ""
            Dim result As Boolean = True

            dirs = di.GetDirectories()
            For Each diTemp As DirectoryInfo In dirs
                If ((diTemp.FullName Like "?USBDisk*") Or (diTemp.FullName Like "?USBStick*")) = True Then
                    discount += 1
                    foundusbdiskname = diTemp.FullName
                End If
            Next

            If discount = 1 Then
                Try
                    files = System.IO.Directory.GetFiles(foundusbdiskname)
                    usbdiskname = foundusbdiskname
                Catch ex As Exception
                    result = False
                End Try
            Else
                result = False
            End If

            Return result
        End Function

        ''' <summary>
        ''' movepdf and copypdf differ only in the flag passed to moveorcopypdf. That flag picks the
        ''' top folder name and decides whether sources are deleted.
        ''' </summary>
        Public Function movepdf() As Boolean
            Return moveorcopypdf(True)
        End Function

        Public Function copypdf() As Boolean
            Return moveorcopypdf(False)
        End Function

        ''' <summary>
        ''' Copies or moves every PDF found two folder levels below the device's PDFs folder to
        ''' &lt;stick&gt;\&lt;serialno&gt;\&lt;Moved PDFs|Copied
        ''' PDFs&gt;\&lt;yyMMdd_HHmmss&gt;\&lt;level1&gt;\&lt;level2&gt;. It returns True only if
        ''' every step succeeded. A partial transfer is possible and still returns False.
        ''' </summary>
        Public Function moveorcopypdf(ByVal movepdfs As Boolean) As Boolean
            Dim pdfresultstr, outfolderstr As String
            Dim pdffolder As DirectoryInfo
            Dim userfolder As DirectoryInfo = New DirectoryInfo("\SDMemory\PRILATEC\User\")
            Dim outserial As DirectoryInfo = New DirectoryInfo("\SDMemory\PRILATEC\User\")
            Dim outtype As DirectoryInfo
            Dim outdate As DirectoryInfo = New DirectoryInfo("\SDMemory\PRILATEC\User\")
            Dim serialnos() As DirectoryInfo = Nothing
            Dim types() As DirectoryInfo = Nothing
            Dim usbdiskname As String = ""
            Dim fis() As FileInfo
            Dim result As Boolean = True
            ' The time is captured once, so the root folder and every per-folder destination use
            ' the same stamp even if the run crosses a second boundary.
            Dim currenttime As DateTime = Now

            ' This string becomes a folder name on the stick, which keeps moved and copied sets in
            ' separate trees.
            pdfresultstr = "Copied PDFs"
            If movepdfs Then
                pdfresultstr = "Moved PDFs"
            End If

            ' Usbdisk detected?
            singleusbdiskname(usbdiskname)
            ' Success here depends on noofusbdisks reporting exactly one readable stick folder.
            ' The path itself comes from the singleusbdiskname call just above.
            If noofusbdisks() <> 1 Then
                result = False
            End If

            ' Instrument output folder exists?
            If result Then
                ' Each folder step runs only while result is still True. The first failure
                ' therefore skips every later step, and nothing is transferred.
                outserial = New DirectoryInfo(usbdiskname & "\" & instrument.serialno)
                If outserial.Exists = False Then
                    Try
                        outserial.Create()
                    Catch ex As Exception
                        result = False
                    End Try
                End If
            End If

            ' PDF output folder
            If result Then
                outtype = New DirectoryInfo(usbdiskname & "\" & instrument.serialno & "\" & pdfresultstr)
                If outtype.Exists = False Then
                    Try
                        outtype.Create()
                    Catch ex As Exception
                        result = False
                    End Try
                End If
            End If

            ' Create destination folder root
            If result Then
                ' The stamp has second resolution. Two runs in the same second find the folder
                ' already present and reuse it.
                outfolderstr = usbdiskname & "\" & instrument.serialno & "\" & pdfresultstr & "\" & currenttime.ToString("yyMMdd_HHmmss")
                outdate = New DirectoryInfo(outfolderstr)
                If outdate.Exists = False Then
                    Try
                        outdate.Create()
                    Catch ex As Exception
                        result = False
                    End Try
                End If
            End If

            If result Then
                ' With no PDFs folder there is nothing to transfer, and the call reports False
                ' rather than an empty success.
                If Not Directory.Exists("\SDMemory\PRILATEC\User\PDFs") Then
                    result = False
                End If
            End If

            If result Then
                pdffolder = New DirectoryInfo("\SDMemory\PRILATEC\User\PDFs")
                ' An empty PDFs folder also returns False, so a True result means at least one
                ' first-level folder was visited.
                serialnos = pdffolder.GetDirectories()
                If serialnos.Length = 0 Then
                    result = False
                End If
            End If

            If result Then
                ' createsingle, createmulti and the report writers save under PDFs\yyyy\MM, so in
                ' practice these two levels are year and month folders. The destination mirrors
                ' them beneath the stamp folder.
                For k1 = 0 To serialnos.Length - 1
                    types = serialnos(k1).GetDirectories()

                    For k2 = 0 To types.Length - 1
                        outdate.Refresh()

                        ' Only *.pdf files are transferred. Any other files stay where they are.
                        fis = types(k2).GetFiles("*.pdf")

                        outfolderstr = usbdiskname & "\" & _
                            instrument.serialno & "\" & _
                            pdfresultstr & "\" & _
                            currenttime.ToString("yyMMdd_HHmmss") & "\" & _
                            serialnos(k1).Name & "\" & _
                            types(k2).Name
                        outdate = New DirectoryInfo(outfolderstr)
                        If outdate.Exists = False Then
                            outdate.Create()
                        End If
                        For Each fi In fis
                            Try
                                ' Refresh is needed because DirectoryInfo caches Exists. If the
                                ' destination disappears, for example when the stick is removed,
                                ' the loop for this folder stops.
                                outdate.Refresh()
                                If outdate.Exists Then
                                    ' Each file's failure sets result to False but does not stop
                                    ' the loop, so the remaining files are still tried. CopyTo
                                    ' without an overwrite flag throws if the name already exists
                                    ' at the destination.
                                    If movepdfs Then
                                        Try
                                            fi.MoveTo(outdate.FullName & "\" & fi.Name)
                                        Catch ex As Exception
                                            result = False
                                        End Try
                                    Else
                                        Try
                                            fi.CopyTo(outdate.FullName & "\" & fi.Name)
                                        Catch ex As Exception
                                            result = False
                                        End Try
                                    End If
                                Else
                                    result = False
                                    Exit For
                                End If
                            Catch ex As Exception
                                result = False
                                Exit For
                            End Try
                        Next

                        ' In move mode the month-level folder is deleted only when it holds no
                        ' files of any type. A leftover non-PDF file keeps it. Delete is
                        ' non-recursive and throws if subfolders remain, which sets result to
                        ' False.
                        If movepdfs Then
                            fis = types(k2).GetFiles("*.*")
                            If fis.Length = 0 Then
                                Try
                                    types(k2).Delete()
                                Catch ex As Exception
                                    result = False
                                End Try
                            End If
                        End If
                    Next

                    ' Once the inner folders are removed, the year-level folder is deleted if it
                    ' has no subfolders left.
                    If movepdfs Then
                        types = serialnos(k1).GetDirectories()
                        If types.Length = 0 Then
                            Try
                                serialnos(k1).Delete()
                            Catch ex As Exception
                                result = False
                            End Try
                        End If
                    End If
                Next
            End If

            Return result
        End Function

        ''' <summary>
        ''' Counts *.pdf files two levels below the PDFs folder, the same layout that moveorcopypdf
        ''' walks. It returns 0 when that folder is missing or empty. The result flag only stops the
        ''' loops; the count gathered so far is always returned.
        ''' </summary>
        Public Function noofpdf() As Long
            Dim serialnos() As DirectoryInfo
            Dim pdfdirectory As DirectoryInfo
            Dim datefolders() As DirectoryInfo
            Dim userfolder As DirectoryInfo = New DirectoryInfo("\SDMemory\PRILATEC\User\")
            Dim outdate As DirectoryInfo
            Dim resultfoldername As String
            Dim fis() As FileInfo
            Dim result As Boolean = True
            Dim currenttime As DateTime = Now
            Dim fi As FileInfo
            Dim pdfno As Long

            pdfdirectory = New DirectoryInfo("\SDMemory\PRILATEC\User\")
            outdate = New DirectoryInfo("\SDMemory\PRILATEC\User\")

            serialnos = Nothing
            datefolders = Nothing

            resultfoldername = ""
            pdfno = 0

            If result Then
                If Not Directory.Exists("\SDMemory\PRILATEC\User\PDFs") Then
                    result = False
                End If
            End If

            If result Then
                pdfdirectory = New DirectoryInfo("\SDMemory\PRILATEC\User\PDFs")
                serialnos = pdfdirectory.GetDirectories()
                If serialnos.Length = 0 Then
                    result = False
                End If
            End If

            If result Then
                ' Iterate through serials
                For i = 0 To serialnos.Length - 1
                    datefolders = serialnos(i).GetDirectories()

                    ' Iterate through datefolders
                    For j = 0 To datefolders.Length - 1
                        ' outdate points at the device's User folder. Each file is counted only
                        ' while that folder still exists; if it is found missing, counting stops
                        ' for the current month folder.
                        outdate.Refresh()

                        fis = datefolders(j).GetFiles("*.pdf")

                        For Each fi In fis
                            Try
                                outdate.Refresh()
                                If outdate.Exists Then
                                    pdfno += 1
                                Else
                                    result = False
                                    Exit For
                                End If
                            Catch ex As Exception
                                result = False
                                Exit For
                            End Try
                        Next
                    Next
                Next
            End If

            Return pdfno
        End Function

        ''' <summary>
        ''' Copies every file in the Databases folder to
        ''' &lt;stick&gt;\&lt;serialno&gt;\Backups\&lt;yyMMdd_HHmmss&gt;, with "_autobackup"
        ''' appended when autobackup is set. The suffix appears in the names that
        ''' restoreoptionsbackup lists later.
        ''' </summary>
        Public Function backup(Optional ByVal autobackup As Boolean = False) As Boolean
            Dim backupfolderstr As String
            Dim dirdb As DirectoryInfo
            Dim outserial As DirectoryInfo
            Dim outbackup As DirectoryInfo
            Dim usbdiskname As String = ""
            Dim fis() As FileInfo
            Dim result As Boolean = True
            Dim currenttime As DateTime = Now
            Dim autoinfo As String

            dirdb = New DirectoryInfo("\SDMemory\PRILATEC\Databases\")
            outserial = New DirectoryInfo("\SDMemory\PRILATEC\User\")
            outbackup = New DirectoryInfo("\SDMemory\PRILATEC\User\")

            usbdiskname = ""
            autoinfo = ""
            If autobackup Then autoinfo = "_autobackup"

            ' Usbdisk detected?
            singleusbdiskname(usbdiskname)
            If noofusbdisks() <> 1 Then
                result = False
            End If

            ' Instrument output folder exists?
            If result Then
                outserial = New DirectoryInfo(usbdiskname & "\" & instrument.serialno)
                If outserial.Exists = False Then
                    Try
                        outserial.Create()
                    Catch ex As Exception
                        result = False
                    End Try
                End If
            End If

            ' Backups folder
            If result Then
                outserial = New DirectoryInfo(usbdiskname & "\" & instrument.serialno & "\Backups")
                If outserial.Exists = False Then
                    Try
                        outserial.Create()
                    Catch ex As Exception
                        result = False
                    End Try
                End If
            End If

            ' Create destination folder root
            If result Then
                backupfolderstr = usbdiskname & "\" & _
                instrument.serialno & "\Backups\" & _
                currenttime.ToString("yyMMdd_HHmmss") & _
                autoinfo
                outbackup = New DirectoryInfo(backupfolderstr)
                If outbackup.Exists = False Then
                    Try
                        outbackup.Create()
                    Catch ex As Exception
                        result = False
                    End Try
                End If
            End If

            ' Files are copied without overwrite. If two backups start in the same second, the
            ' folder is reused and the first CopyTo throws, which returns False. Exit For stops at
            ' the first failure, so a partial backup folder can remain on the stick.
            If result Then
                outbackup.Refresh()

                ' Copy database files
                fis = dirdb.GetFiles("*.*")
                For Each fi In fis
                    Try
                        If outbackup.Exists Then
                            fi.CopyTo(outbackup.FullName & "\" & fi.Name)
                        Else
                            result = False
                            Exit For
                        End If
                    Catch ex As Exception
                        result = False
                        Exit For
                    End Try
                Next
            End If

            Return result
        End Function

        ''' <summary>
        ''' Returns True when the single stick has at least one root folder starting with PA or PX
        ''' that contains a Backups subfolder. An exception while listing is reported as False.
        ''' </summary>
        Public Function restoreavailable() As Boolean
            Dim result As Boolean = False
            Dim restoresource As String
            Dim sourcedir As DirectoryInfo

            restoresource = ""
            singleusbdiskname(restoresource)
            If noofusbdisks() = 1 Then
                sourcedir = New DirectoryInfo(restoresource & "\")
                If sourcedir.Exists Then
                    Try
                        Dim serials() As DirectoryInfo = sourcedir.GetDirectories("PA*")
                        Dim types() As DirectoryInfo = sourcedir.GetDirectories("PX*")
                        Dim listfolders() As DirectoryInfo
                        ' The two arrays are joined into one of length serials + types. ReDim
                        ' takes an upper bound, hence the -1. For example, 2 PA folders and 1 PX
                        ' folder give listfolders(0..2), with the PX folder at index 2.
                        If serials.Length + types.Length > 0 Then
                            ReDim listfolders(serials.Length + types.Length - 1)
                            For i = 0 To serials.Length - 1
                                listfolders(i) = serials(i)
                            Next
                            For i = 0 To types.Length - 1
                                listfolders(i + serials.Length) = types(i)
                            Next
                            For Each s In listfolders
                                If Directory.Exists(s.FullName & "\Backups") Then
                                    result = True
                                End If
                            Next
                        End If
                    Catch ex As Exception
                        result = False
                    End Try
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Lists the same candidate folders as restoreavailable but returns their names relative to
        ''' the stick root. Errors are swallowed, so the caller gets whatever was gathered before
        ''' the failure, possibly an empty array.
        ''' </summary>
        Public Function restoreoptionsinstr() As String()
            Dim sources() As String = {}
            Dim restoresource As String
            Dim sourcedir As DirectoryInfo

            restoresource = ""
            singleusbdiskname(restoresource)
            If noofusbdisks() = 1 Then
                sourcedir = New DirectoryInfo(restoresource & "\")
                Try
                    Dim serials() As DirectoryInfo = sourcedir.GetDirectories("PA*")
                    Dim types() As DirectoryInfo = sourcedir.GetDirectories("PX*")
                    Dim listfolders() As DirectoryInfo
                    If serials.Length + types.Length > 0 Then
                        ReDim listfolders(serials.Length + types.Length - 1)
                        For i = 0 To serials.Length - 1
                            listfolders(i) = serials(i)
                        Next
                        For i = 0 To types.Length - 1
                            listfolders(i + serials.Length) = types(i)
                        Next
                        For Each s In listfolders
                            If Directory.Exists(s.FullName & "\Backups") Then
                                ' ReDim Preserve raises the upper bound to the old count, adding
                                ' one slot at the end. For example, Count 2 becomes indices 0..2,
                                ' and the new name goes in slot 2.
                                ReDim Preserve sources(sources.Count)
                                ' Strips the stick prefix plus separator. "\USBDisk\PA01" minus
                                ' the 9 characters of "\USBDisk\" leaves "PA01", which
                                ' restoreoptionsbackup accepts back as its instrument argument.
                                sources(sources.Count - 1) = s.FullName.Substring((restoresource & "\").Length)
                            End If
                        Next
                    End If
                Catch ex As Exception

                End Try
            End If

            Return sources
        End Function

        ''' <summary>
        ''' The instrument parameter shadows the module-level instrument object inside this method.
        ''' options is first reset to an empty array, so the caller never sees stale entries. It
        ''' then receives one backup folder name per entry, in the order GetDirectories returns
        ''' them, which .NET does not guarantee to be sorted.
        ''' </summary>
        Public Function restoreoptionsbackup(ByVal instrument As String, ByRef options() As String) As Boolean
            Dim sourcedir As DirectoryInfo
            Dim diBackups() As DirectoryInfo
            Dim result As Boolean = True

            ReDim options(-1)

            Dim restoresource As String = ""
            singleusbdiskname(restoresource)
            If noofusbdisks() = 1 Then
                sourcedir = New DirectoryInfo(restoresource & "\" & instrument & "\Backups")
                If sourcedir.Exists Then
                    diBackups = sourcedir.GetDirectories
                    For Each di In diBackups
                        ReDim Preserve options(options.Count)
                        options(options.Count - 1) = di.Name
                    Next
                Else
                    result = False
                End If
            Else
                result = False
            End If

            Return result
        End Function

        ''' <summary>
        ''' Overwrites the live database files with every file in the chosen folder except
        ''' language.sdf (compared case-insensitively), so the current language data stays. It then
        ''' reloads each in-memory object from the new files. Any exception returns False, but files
        ''' copied before the failure remain overwritten.
        ''' </summary>
        Public Function restorefromfolder(ByVal _path As String) As Boolean
            Dim diRestore As DirectoryInfo
            Dim diDBs As DirectoryInfo
            Dim fis() As FileInfo

            Try
                diRestore = New DirectoryInfo(_path)
                fis = diRestore.GetFiles
                diDBs = New DirectoryInfo("\SDMemory\PRILATEC\Databases\")
                For Each fi In fis
                    If fi.Name.ToLower <> "language.sdf" Then
                        fi.CopyTo("\SDMemory\PRILATEC\Databases\" & fi.Name, True)
                    End If
                Next
                ' Reload order matters here. initselectedmethod runs only after methods and config
                ' have been reloaded, and setupzerospanmethods runs last, after every list it
                ' depends on is current.
                instrument.load()

                tempconsts.load()
                maintenance.load(0, False)
                maintenance.serviceinspection.load_recommendedfrequency()
                syslog.load_lastbackup()
                calib.load()
                pol.defaultrequested = True ' Force update on next poltesting

                methods.loadfromdatabase()
                scales.loadfromdatabase()
                tcs.loadfromdatabase()
                config.loadfromdatabase()
                users.loadfromdatabase()
                methods.initselectedmethod()
                setupzerospanmethods()

                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' _path must end with a separator because "config.sdf" is appended directly. Only
        ''' config.sdf is replaced, so this reloads just the lists built from it and restarts the
        ''' peltier control. Unlike restorefromfolder, instrument, calibration and maintenance data
        ''' are not reloaded. File.Copy is unguarded, so its exceptions reach the caller.
        ''' </summary>
        Public Function clonefromfolder(ByVal _path As String) As Boolean
            If File.Exists(_path & "config.sdf") Then
                File.Copy(_path & "config.sdf", "\SDMemory\PRILATEC\Databases\config.sdf", True)
                scales.loadfromdatabase()
                tcs.loadfromdatabase()
                methods.loadfromdatabase()
                users.loadfromdatabase()
                config.loadfromdatabase()
                startstoppeltier()
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Checks candidate files from copies staged in a Temp folder, so nothing in Databases is
        ''' touched. The config check runs first. The instrument check runs only if config passed
        ''' and instrument.sdf exists; otherwise the config verdict stands. The Temp folder is
        ''' deleted recursively at the end whatever the outcome.
        ''' </summary>
        Public Function clonefoldercompatible(ByVal _path As String, ByVal sameserialno As Boolean) As Boolean
            Dim result As Boolean = False

            ' Windows file names are case-insensitive, so "CONFIG.SDF" finds a file stored as
            ' config.sdf.
            If File.Exists(_path & "CONFIG.SDF") Then
                If Not Directory.Exists("\SDMemory\PRILATEC\Temp") Then
                    Directory.CreateDirectory("\SDMemory\PRILATEC\Temp")
                End If
                File.Copy(_path & "CONFIG.SDF", "\SDMemory\PRILATEC\Temp\config.sdf", True)
                result = config.checkcompatibility("\SDMemory\PRILATEC\Temp\config.sdf", "B&SRFM340-12", False)
            End If

            If result Then
                ' Check for correct instrument model if config.sdf ok and exists
                If File.Exists(_path & "instrument.sdf") Then
                    If Not Directory.Exists("\SDMemory\PRILATEC\Temp") Then
                        Directory.CreateDirectory("\SDMemory\PRILATEC\Temp")
                    End If
                    File.Copy(_path & "instrument.sdf", "\SDMemory\PRILATEC\Temp\instrument.sdf", True)
                    result = instrument.checkcompatibility("\SDMemory\PRILATEC\Temp\instrument.sdf", "B&SRFM340-12", False, sameserialno, True)
                End If
            End If

            If Directory.Exists("\SDMemory\PRILATEC\Temp") Then
                Directory.Delete("\SDMemory\PRILATEC\Temp", True)
            End If

            Return result
        End Function

        ''' <summary>
        ''' Reports True only when \Update\_compatibility.dat on the stick contains this build's tag
        ''' as a substring. The tag is built from the running assembly's name and version.
        ''' </summary>
        Public Function updateavailable() As Boolean
            Dim result As Boolean = False
            Dim usbstick As String = ""
            Dim compstatement As String
            Dim thisname As String
            Dim thisversion As System.Version

            singleusbdiskname(usbstick)
            If Directory.Exists(usbstick & "\Update") Then
                If File.Exists(usbstick & "\Update\_compatibility.dat") Then
                    Dim sr As StreamReader
                    sr = New StreamReader(usbstick & "\Update\_compatibility.dat")
                    ' May have more than one listed in here, but we only care about this one
                    Dim readall As String = sr.ReadToEnd
                    thisversion = Assembly.GetExecutingAssembly().GetName().Version
                    thisname = Assembly.GetExecutingAssembly().GetName().Name
                    ' Chr(Minor + 65) turns the minor version into a letter, 0 → "A". For example,
                    ' Major 4 and Minor 2 give "<name>-04C".
                    compstatement = thisname & "-" & thisversion.Major.ToString("00") & Chr(thisversion.Minor + 65)
                    If readall.Contains(compstatement) Then
                        result = True
                    End If
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Mirrors a stick folder tree into the device's User folder, creating folders as needed
        ''' and overwriting files. It descends into subfolders before copying the current folder's
        ''' files. Any exception ends the work at that level silently.
        ''' </summary>
        Public Function updatesoftwaredcopyfolder(ByVal diSource As DirectoryInfo) As Boolean
            Dim result As Boolean

            Dim usbstick As String = ""
            singleusbdiskname(usbstick)

            Try
                Dim dis() = diSource.GetDirectories
                Dim fis() As FileInfo
                ' Destination paths swap the "<stick>\" prefix for the User folder path. For
                ' example, "\USBDisk\Update\sub\a.bin" becomes "...\User\Update\sub\a.bin".
                Dim diDest As String = diSource.FullName.Replace(usbstick & Path.DirectorySeparatorChar, "\SDMemory\PRILATEC\User\")
                If Not Directory.Exists(diDest) Then
                    Directory.CreateDirectory(diDest)
                End If
                For Each di In dis
                    ' Recursion goes through the global usbdisk instance, and each level calls
                    ' singleusbdiskname again to rebuild the prefix.
                    usbdisk.updatesoftwaredcopyfolder(di)
                Next
                fis = diSource.GetFiles
                For Each fi In fis
                    File.Copy(fi.FullName, fi.FullName.Replace(usbstick & Path.DirectorySeparatorChar, "\SDMemory\PRILATEC\User\"), True)
                Next
            Catch ex As Exception

            End Try

            Return result
        End Function
    End Class

    ''' <summary>
    ''' Holds one PDF document at a time in pdfDoc and pdfPage. currY is the vertical pen position
    ''' that every output routine reads and advances. A report is built as createnewpdf, then
    ''' outputheader, then section writers, then the footer(s), then outputfinished, which saves and
    ''' disposes. All coordinates are PDF points derived from millimetres.
    ''' </summary>
    Public Class classpdfoutput
        ' Not really a user class, but it does require access to user customisable files like headerlogo.bmp
        Private pdfDoc As PDFDocument
        Private pdfPage As PDFPage

        ' PDF output consts
        Public toMM As Single = 2.834646
        ''' <summary>
        ''' toMM is points per millimetre (72 points per inch / 25.4). Field initialisers run top to
        ''' bottom, so toMM must stay above these lines or every size would be zero. A4 becomes 210
        ''' × 2.834646 ≈ 595.3 by 297 × 2.834646 ≈ 841.9 points.
        ''' </summary>
        Public pageWidth As Single = 210 * toMM
        Public pageHeight As Single = 297 * toMM
        Public pageLeftMargin As Single = 20 * toMM
        Public pageLineSpacing As Single = 6 * toMM
        Public pageTopMargin As Single = 20 * toMM
        ''' <summary>
        ''' The four-column tabs work out as A = 20 + (105 − 20) / 2 = 62.5 mm, B = 105 mm and C =
        ''' 147.5 mm. calcTab4Cols uses the same formulas to restore these values.
        ''' </summary>
        Public pageTabAPos As Single = pageLeftMargin + (((pageWidth / 2) - pageLeftMargin) / 2)
        Public pageTabBPos As Single = pageWidth / 2
        Public pageTabCPos As Single = pageTabBPos + (((pageWidth / 2) - pageLeftMargin) / 2)
        ''' <summary>
        ''' The space right of tab A, less the right margin, is 210 − 62.5 − 20 = 127.5 mm, and a
        ''' fifth of it is 25.5 mm. That puts D at 139 mm and E at 164.5 mm. These are drawn only in
        ''' the six-column layout, where calcTab6Cols moves B and C to 88 mm and 114 mm.
        ''' </summary>
        Public pageTabDPos As Single = pageTabAPos + ((((pageWidth - pageTabAPos) - pageLeftMargin) / 5) * 3)
        Public pageTabEPos As Single = pageTabAPos + ((((pageWidth - pageTabAPos) - pageLeftMargin) / 5) * 4)

        ''' <summary>
        ''' Typed as Object because createnewpdf assigns either a CJKFont or a PDFFont depending on
        ''' language, and calls on them are late-bound. createnewpdf must run before any drawing, or
        ''' these are Nothing.
        ''' </summary>
        Private fntNormal As Object
        Private fntNormalBold As Object

        ''' <summary>
        ''' A single black brush for all text and a 0.5-point black pen for the heading underlines
        ''' and the footer rule.
        ''' </summary>
        Private brushBlack As New PDFBrush(New PDFRgbColor(0, 0, 0))
        Private penBlack As New PDFPen(New PDFRgbColor(0, 0, 0), 0.5)

        ' Output position
        Public currY As Single = pageTopMargin

        ' Folder and filename
        Public path As String
        ''' <summary>
        ''' outputfinished saves to path &amp; filename with no separator added, so path must end
        ''' with a backslash, as every caller's path does. createnewpdf replaces filename only when
        ''' it is given a non-empty name, so a name set earlier carries over.
        ''' </summary>
        Public filename As String
        ''' <summary>
        ''' createnewpdf refuses to start a document when the target folder already holds this many
        ''' entries or more.
        ''' </summary>
        Public Const MAXFILES As Integer = 999

        ''' <summary>
        ''' Produces "&lt;serialno&gt;_&lt;yyMMdd_HHmmss&gt;.pdf", adding "_&lt;batch&gt;" when
        ''' batch logging is on. The character replacement runs only in that case: batch "A/1"
        ''' yields "..._A#1.pdf". The same character set is what validatefilename rejects.
        ''' </summary>
        Public Function createfilename(ByVal _datenum As Date) As String
            Dim illegalchars() As String = {"<", ">", "/", "\", "|", "?", "*", """", ":"}
            Dim filename As String = ""
            Dim path As String

            path = "PDF Files\" & _datenum.Year.ToString("0000") & "\" & _datenum.Month.ToString("00")

            filename = instrument.serialno & "_" & _datenum.ToString("yyMMdd_HHmmss")

            If config.glp.batch > 0 Then
                filename = filename & "_" & optics.result.batch
                For Each str As String In illegalchars
                    If filename.Contains(str) Then
                        filename = filename.Replace(str, "#")
                    End If
                Next
            End If

            filename &= ".pdf"

            Return filename
        End Function

        ''' <summary>
        ''' Prepares fonts for the loaded language, settles the target folder, enforces the
        ''' per-folder file limit and then opens a new encrypted A4 document with one page. It
        ''' returns False, leaving pdfDoc untouched, if the folder cannot be created or is full.
        ''' </summary>
        Public Function createnewpdf(Optional ByVal _path As String = "", _
                                     Optional ByVal _filename As String = "", _
                                     Optional ByVal addPageToDoc As Boolean = True) As Boolean
            Dim pdfresultfilenames() As String
            Dim result As Boolean = True
            ' A Static local in an instance method keeps its value between calls on the same
            ' instance. Fonts are rebuilt only when the lower-cased language name differs from the
            ' one last used.
            Static PDFOUTPUT_CURRENTFONTMODE As String = ""

            ' Init the fonts that need to be changed depending on the language
            If (lang.loaded.ToLower = "chinese") And (PDFOUTPUT_CURRENTFONTMODE <> "chinese") Then
                fntNormal = New CJKFont(CType(6, CJKFontFace), 11)
                fntNormalBold = New CJKFont(CType(6, CJKFontFace), 11)
                CType(fntNormalBold, CJKFont).Bold = True
            ElseIf (lang.loaded.ToLower = "japanese") And (PDFOUTPUT_CURRENTFONTMODE <> "japanese") Then
                fntNormal = New CJKFont(CType(6, CJKFontFace), 11)
                fntNormalBold = New CJKFont(CType(6, CJKFontFace), 11)
                CType(fntNormalBold, CJKFont).Bold = True
            ElseIf (lang.loaded.ToLower = "korean") And (PDFOUTPUT_CURRENTFONTMODE <> "korean") Then
                fntNormal = New CJKFont(CType(2, CJKFontFace), 11)
                fntNormalBold = New CJKFont(CType(2, CJKFontFace), 11)
                CType(fntNormalBold, CJKFont).Bold = True
            ElseIf (lang.loaded.ToLower = "russian") And (PDFOUTPUT_CURRENTFONTMODE <> "russian") Then
                fntNormal = New CJKFont(CType(2, CJKFontFace), 8)
                fntNormalBold = New CJKFont(CType(4, CJKFontFace), 8)
            ElseIf lang.loaded.ToLower <> PDFOUTPUT_CURRENTFONTMODE Then
                fntNormal = New PDFFont(CType(3, PDFFontFace), 11)
                fntNormalBold = New PDFFont(CType(3, PDFFontFace), 11)
                CType(fntNormalBold, PDFFont).Bold = True
            End If
            ' Recorded after the branch, so the next call skips rebuilding while the language is
            ' unchanged.
            PDFOUTPUT_CURRENTFONTMODE = lang.loaded.ToLower

            ' An empty _path falls back to the User folder root. createsingle, multiheader and the
            ' report writers always pass a dated PDFs subfolder.
            If _path <> "" Then
                path = _path
            Else
                path = "\SDMemory\PRILATEC\User\"
            End If
            If _filename <> "" Then
                filename = _filename
            End If

            ' Check files flushed permanently
            If Not Directory.Exists(path) Then
                Directory.CreateDirectory(path)
                ' Create failed, most likely tried to write to '\' dir
                If Not Directory.Exists(path) Then
                    msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(345, 1), lang.keyrefsmuli({1, 0, 0, 0}), 3, False, False, False, False, False)
                    result = False
                End If
            End If
            ' For example, 999 files already in the month folder trigger the dialog and a False
            ' return, so no document is started.
            pdfresultfilenames = Directory.GetFiles(path)
            If pdfresultfilenames.Length >= MAXFILES Then
                msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(347, 3), lang.keyrefsmuli({1, 0, 0, 0}), 3, False, False, False, False, False)
                result = False
            End If

            If result Then
                pdfDoc = New PDFDocument
                pdfPage = pdfDoc.AddPage()
                pdfPage.Size = PDFPageSize.A4

                ' Sixteen random bytes are Base64-encoded into a 24-character owner password. The
                ' key is a local and is dropped when the method returns, so nothing in this class
                ' can reopen the document with owner rights.
                Dim ownerkey(15) As Byte
                Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider
                    rng.GetBytes(ownerkey)
                End Using

                pdfDoc.SecurityManager = New O2S.Components.PDF4NET.Security.PDFSecurityManager
                pdfDoc.SecurityManager.EncryptionAlgorithm = O2S.Components.PDF4NET.Security.EncryptionAlgorithm.RC4
                pdfDoc.SecurityManager.KeySize = O2S.Components.PDF4NET.Security.EncryptionKeySize.Key128Bit
                pdfDoc.SecurityManager.UserPassword = System.Text.Encoding.ASCII.GetBytes("")
                pdfDoc.SecurityManager.OwnerPassword = System.Text.Encoding.ASCII.GetBytes(Convert.ToBase64String(ownerkey))
                ' With RC4 at 128 bits, the permissions allow full-quality printing, content and
                ' accessibility extraction, interactive editing and page assembly. They forbid
                ' document modification and form filling.
                pdfDoc.SecurityManager.AllowPrint = True
                pdfDoc.SecurityManager.FullQualityPrint = True
                pdfDoc.SecurityManager.AllowModifyDocument = False
                pdfDoc.SecurityManager.AllowExtractContent = True
                pdfDoc.SecurityManager.AllowInteractiveEdit = True
                pdfDoc.SecurityManager.AllowFormsFill = False
                pdfDoc.SecurityManager.AllowAccessibilityExtractContent = True
                pdfDoc.SecurityManager.AllowAssembleDocument = True
            End If

            Return result
        End Function

        ''' <summary>
        ''' Writes a complete one-result report for the global optics.result. The default folder
        ''' uses the result's own timestamp, not the current time. The calls are ordered because
        ''' outputheader resets currY to the top, the footer moves it to the bottom, and
        ''' outputfinished saves and disposes the document.
        ''' </summary>
        Public Function createsingle(Optional ByVal _path As String = "", _
                             Optional ByVal _filename As String = "") As Boolean
            Dim result As Boolean

            If _path = "" Then
                _path = "\SDMemory\PRILATEC\User\" & _
                            "\PDFs\" & _
                            optics.result.datenum.Year.ToString("0000") & "\" & _
                            optics.result.datenum.Month.ToString("00") & "\"
            End If
            result = createnewpdf(_path, _filename, True)

            If result Then
                outputheader()
                outputreadinfo()
                outputsingleresult()
                outputfooter()
                outputfinished()
            End If

            Return result
        End Function

        ''' <summary>
        ''' Opens a document and writes the header and the full read-info block, including the
        ''' stability lines. It leaves the document open, so the caller must append rows and then
        ''' call outputfinished.
        ''' </summary>
        Public Function multiheader() As Boolean
            Dim result As Boolean
            Dim path As String

            path = "\SDMemory\PRILATEC\User\PDFs\" & _
                        optics.result.datenum.Year.ToString("0000") & "\" & _
                        optics.result.datenum.Month.ToString("00") & "\"

            If createnewpdf(path, "", True) Then
                outputheader(True)
                outputreadinfo()
            End If

            Return result
        End Function

#Region "Output routines"
        ''' <summary>
        ''' A user-supplied headerlogo.bmp in the Customisation folder takes precedence over the
        ''' built-in resource. A new Bitmap is loaded on each call.
        ''' </summary>
        Private Function headerbitmap() As Bitmap
            If File.Exists("\SDMemory\PRILATEC\User\Customisation\headerlogo.bmp") Then
                Return New Bitmap("\SDMemory\PRILATEC\User\Customisation\headerlogo.bmp")
            Else
                Return My.Resources.bm_defaultheaderlogo
            End If
        End Function

        ''' <summary>
        ''' Always starts from the top margin, so it must be the first thing drawn on a page.
        ''' resultavailable chooses whether the overdue note comes from the stored result or from
        ''' the live maintenance state.
        ''' </summary>
        Public Function outputheader(Optional ByVal resultavailable As Boolean = True) As Boolean
            Dim result As Boolean
            Dim headerimage As PDFImage
            Dim headerstring As String = ""
            Dim headerstatus() As String

            currY = pageTopMargin

            ' The model name sits 10 mm below the top margin, on a baseline at 30 mm.
            pdfPage.Canvas.DrawText(instrument.model, fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY + (10 * toMM))

            headerimage = New PDFImage(headerbitmap)
            ' The logo is 47 mm wide and right-aligned to the margin, so its left edge is at 210 −
            ' 47 − 20 = 143 mm.
            pdfPage.Canvas.DrawImage(headerimage, pageWidth - (47 * toMM) - pageLeftMargin, currY, (47 * toMM))

            ' Moves the pen to 45 mm, clear of the logo, for the first heading.
            currY += 25 * toMM

            headerstring = lang.dialogs(351)
            If resultavailable Then
                ' The overdue text is the element after the first comma in servicestatus, so the
                ' stored status must contain a comma whenever it mentions overdue.
                If optics.result.servicestatus.ToLower.Contains("overdue") Then
                    headerstatus = optics.result.servicestatus.Split(",")
                    headerstring &= "  *** " & headerstatus(1) & " ***"
                End If
            Else
                If maintenance.serviceinspection.overdue Then
                    headerstring &= "  *** " & maintenance.serviceinspection.daysuntilnextdue(False) & " ***"
                End If
            End If
            pdfPage.Canvas.DrawText(headerstring, fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
            ' Section headings are underlined 1.5 mm below their baseline, from margin to margin.
            ' The same pattern repeats for every heading in this class.
            pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + (1.5 * toMM), pageWidth - pageLeftMargin, currY + (1.5 * toMM))
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText(lang.dialogs(352), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            pdfPage.Canvas.DrawText(instrument.serialno, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            pdfPage.Canvas.DrawText(lang.dialogs(353), fntNormal, Nothing, brushBlack, pageTabBPos, currY) ' Software version
            Dim thisversion As System.Version = Assembly.GetExecutingAssembly().GetName().Version
            Dim thisname As String = Assembly.GetExecutingAssembly().GetName().Name
            ' For example, Major 3, Minor 1 and Revision 7 print "<name>-03 Rev. B.7". The letter
            ' comes from the same Minor + 65 mapping used in updateavailable.
            pdfPage.Canvas.DrawText(thisname & "-" & thisversion.Major.ToString("00") & " Rev. " & Chr(thisversion.Minor + 65) & "." & thisversion.Revision.ToString(), fntNormal, Nothing, brushBlack, pageTabCPos, currY)

            currY += pageLineSpacing

            currY += pageLineSpacing

            Return result
        End Function

        ''' <summary>
        ''' Writes calibration dates, then method settings, then optional multiplier, range and
        ''' equation-constant rows, then the stability lines, then the GLP user and batch block.
        ''' multioutput drops the stability and limits lines, which apply per reading.
        ''' </summary>
        Public Function outputreadinfo(Optional ByVal multioutput As Boolean = False) As Boolean
            Dim result As Boolean
            Dim resultstr As String
            Dim calibrationfont As PDFFontBase
            Dim tempresultstr As String = ""

            pdfPage.Canvas.DrawText(lang.dialogs(354), fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
            pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + (1.5 * toMM), pageWidth - pageLeftMargin, currY + (1.5 * toMM))
            currY += pageLineSpacing

            ' Last zero
            pdfPage.Canvas.DrawText(lang.dialogs(355), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            pdfPage.Canvas.DrawText(config.datetime.datestrformat(calib.current.lastzerodate), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            currY += pageLineSpacing

            ' Last span
            pdfPage.Canvas.DrawText(lang.dialogs(358), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            pdfPage.Canvas.DrawText(config.datetime.datestrformat(calib.current.lastspandate) & ", " & calib.current.lastspandetails, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            currY += pageLineSpacing

            currY += pageLineSpacing

            ' Method
            pdfPage.Canvas.DrawText(lang.names(25), fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
            pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + (1.5 * toMM), pageWidth - pageLeftMargin, currY + (1.5 * toMM))
            currY += pageLineSpacing

            ' The method name row appears only when methods are in use. The lines after it still
            ' read selectedmethod regardless.
            If methods.usemethods Then
                ' No method in method changers if no method
                pdfPage.Canvas.DrawText(lang.dialogs(81), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(methods.selectedmethod.name, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing
            End If

            ' Scale and TC
            resultstr = methods.selectedmethod.scale & " (" & scales.returnid(methods.selectedmethod.scale) & ")"
            If methods.selectedmethod.scale = "angular (°a)" _
                Or methods.selectedmethod.scale = "iss (°z)" Then
                resultstr = methods.selectedmethod.scale
            End If
            calibrationfont = fntNormal
            pdfPage.Canvas.DrawText(lang.names(102), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            ' 100 points is about 35.3 mm, under the 42.5 mm gap between tab A and tab B. Text
            ' wider than that is cut down to just the id in parentheses, so it does not run into
            ' the next column.
            If calibrationfont.MeasureString(resultstr) > 100 Then
                pdfPage.Canvas.DrawText("(" & scales.returnid(methods.selectedmethod.scale) & ")", fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            Else
                pdfPage.Canvas.DrawText(resultstr, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            End If

            resultstr = methods.selectedmethod.tc & " (" & tcs.returnid(methods.selectedmethod.tc) & ")"
            pdfPage.Canvas.DrawText(lang.names(90), fntNormal, Nothing, brushBlack, pageTabBPos, currY)
            If calibrationfont.MeasureString(resultstr) > 100 Then
                pdfPage.Canvas.DrawText("(" & tcs.returnid(methods.selectedmethod.tc) & ")", fntNormal, Nothing, brushBlack, pageTabCPos, currY)
            Else
                pdfPage.Canvas.DrawText(resultstr, fntNormal, Nothing, brushBlack, pageTabCPos, currY)
            End If
            currY += pageLineSpacing

            ' Tube / temp
            pdfPage.Canvas.DrawText(lang.names(330) & " (mm):", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            pdfPage.Canvas.DrawText(methods.selectedmethod.returntubelentext(False, False), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            If instrument.usepeltier Then
                ' Dump this field compared to the old options if no peltier present (is not possible on old instruments)
                ' Remove (cell) in display if set, and save space on one of the columns onscreen
                If config.temp.mode = 0 Then
                    tempresultstr = " (" & lang.names(131) & ")"
                End If
                pdfPage.Canvas.DrawText(lang.names(52) & ":", fntNormal, Nothing, brushBlack, pageTabBPos, currY)
                pdfPage.Canvas.DrawText(methods.selectedmethod.settemp.ToString("0.0") & "°C" & tempresultstr, fntNormal, Nothing, brushBlack, pageTabCPos, currY)
            End If
            currY += pageLineSpacing

            ' Resolution
            pdfPage.Canvas.DrawText(lang.names(27) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            ' resol is used as an offset from entry 23 of lang.values, so resolution 0 prints
            ' lang.values(23).
            pdfPage.Canvas.DrawText(lang.values(23 + methods.selectedmethod.resol), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            currY += pageLineSpacing

            ' pageLeftPos marks where the next optional item goes on this shared line. It moves to
            ' tab B once the first item is drawn.
            Dim pageLeftPos As Single = pageLeftMargin
            Dim newouput As Boolean = False
            ' TS Multiplier / Range
            If methods.selectedmethod.scaleequation = 100 _
            Or methods.selectedmethod.scaleequation = 101 _
            Or methods.selectedmethod.scaleequation = 1 Then
                ' The multiplier is shown only when it is clearly not 1. For example, 1.005 is
                ' hidden and 1.02 is shown.
                If (methods.selectedmethod.multi > 1.01) Or (methods.selectedmethod.multi < 0.99) Then
                    pdfPage.Canvas.DrawText(lang.names(175) & ":", fntNormal, Nothing, brushBlack, pageLeftPos, currY)
                    pdfPage.Canvas.DrawText(methods.selectedmethod.multi.ToString("0.0"), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                    pageLeftPos = pageTabBPos
                End If
            End If
            If methods.selectedmethod.scaleequation = 100 Then
                If methods.selectedmethod.range <> 3 Then
                    pdfPage.Canvas.DrawText(lang.names(176) & ":", fntNormal, Nothing, brushBlack, pageLeftPos, currY)
                    ' The value sits the same 42.5 mm to the right of its label as tab A is from
                    ' the margin. Following a multiplier, label and value land at 105 mm and 147.5
                    ' mm.
                    pdfPage.Canvas.DrawText(lang.values(90 + methods.selectedmethod.range), fntNormal, Nothing, brushBlack, pageLeftPos + (pageTabAPos - pageLeftMargin), currY)
                    pageLeftPos = pageTabBPos
                End If
            End If
            ' A new line is taken only if one of the items above was drawn. Comparing the
            ' two-decimal text of the positions avoids an exact Single comparison.
            If pageLeftPos.ToString("0.00") <> pageLeftMargin.ToString("0.00") Then
                currY += pageLineSpacing
            End If

            ' Equation constants
            If methods.selectedmethod.scaleequation >= 102 Then
                ' Equation 104 deliberately prints nothing here, and values of 102 or more that
                ' are not listed fall through silently.
                Select Case methods.selectedmethod.scaleequation
                    Case 102
                        pdfPage.Canvas.DrawText(lang.names(177) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                        pdfPage.Canvas.DrawText(optics.result.eqconsts(3).ToString("0.0000"), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                        currY += pageLineSpacing
                    Case 107
                        pdfPage.Canvas.DrawText(lang.names(177) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                        pdfPage.Canvas.DrawText(optics.result.eqconsts(3).ToString("0.0000"), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                        currY += pageLineSpacing
                        pdfPage.Canvas.DrawText(lang.names(309), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                        pdfPage.Canvas.DrawText(optics.result.eqconsts(4).ToString("0.00"), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                        currY += pageLineSpacing
                    Case 103
                        pdfPage.Canvas.DrawText(lang.names(193), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                        pdfPage.Canvas.DrawText(optics.result.eqconsts(2).ToString("0.0000"), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                        currY += pageLineSpacing
                    Case 104
                    Case 105
                        pdfPage.Canvas.DrawText(lang.names(184) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                        pdfPage.Canvas.DrawText(optics.result.eqconsts(3).ToString("0.0000"), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                        currY += pageLineSpacing
                    Case 106
                        pdfPage.Canvas.DrawText(lang.names(184) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                        pdfPage.Canvas.DrawText(optics.result.eqconsts(3).ToString("0.0000"), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                        currY += pageLineSpacing
                End Select
            End If

            ' Stability 
            If Not multioutput Then
                pdfPage.Canvas.DrawText(lang.names(53) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(methods.selectedmethod.stabilitysummary, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing

                pdfPage.Canvas.DrawText(lang.names(54) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(methods.selectedmethod.limitssummary, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing
            End If

            currY += pageLineSpacing

            ' The block appears when either the user or the batch option is non-zero. Each row
            ' inside has its own > 0 test.
            If config.glp.batch <> 0 Or config.glp.loguser <> 0 Then
                If Not instrument.special_jaldevan Then
                    pdfPage.Canvas.DrawText(lang.dialogs(357), fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
                    pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + (1.5 * toMM), pageWidth - pageLeftMargin, currY + (1.5 * toMM))
                    currY += pageLineSpacing

                    pageLeftPos = pageLeftMargin
                    If config.glp.loguser > 0 Then
                        pdfPage.Canvas.DrawText(lang.names(71), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                        pdfPage.Canvas.DrawText(optics.result.user, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                        currY += pageLineSpacing
                    End If

                    If config.glp.batch > 0 Then
                        pdfPage.Canvas.DrawText(lang.names(70), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                        pdfPage.Canvas.DrawText(optics.result.batch, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                        currY += pageLineSpacing
                    End If

                    currY += pageLineSpacing
                Else
                    ' When the instrument's special flag is set, this block is handed to a
                    ' separate routine. It receives the page, pen position, tab stops, spacing,
                    ' brush, pen and both fonts instead.
                    special_jaldevan.special_jaldevan_outputpdftrace(pdfPage, currY, pageLeftPos, pageWidth, pageLeftMargin, pageTabAPos, pageTabBPos, pageTabCPos, pageLineSpacing, toMM, brushBlack, penBlack, fntNormal, fntNormalBold)
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Must follow outputreadinfo on the same page because it continues from currY. Every value
        ''' comes from the global optics.result. A " (*)" after a value marks a failed limit, and
        ''' the note at the end explains it.
        ''' </summary>
        Public Function outputsingleresult() As Boolean
            Dim result As Boolean
            Dim resultstr As String
            Dim tempresultstr As String = ""

            ' Main result
            pdfPage.Canvas.DrawText(lang.dialogs(359), fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
            pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + (1.5 * toMM), pageWidth - pageLeftMargin, currY + (1.5 * toMM))
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText(lang.names(136), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            pdfPage.Canvas.DrawText(optics.result.vdate, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText(lang.names(89), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            pdfPage.Canvas.DrawText(optics.result.time, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            currY += pageLineSpacing

            ' The equation type adds extra rows ahead of the main reading. For 104, a third row
            ' appears only when the purity scale's constant 3 equals 3.
            Select Case methods.selectedmethod.scaleequation
                Case 102, 107
                    tempresultstr = formatreading(optics.result.eqconsts(0), optics.result.numformat)
                    pdfPage.Canvas.DrawText(lang.names(274), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                    pdfPage.Canvas.DrawText(tempresultstr, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                    currY += pageLineSpacing
                Case 103
                    tempresultstr = formatreading(optics.result.eqconsts(0), optics.result.numformat)
                    pdfPage.Canvas.DrawText(lang.names(274), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                    pdfPage.Canvas.DrawText(tempresultstr, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                    currY += pageLineSpacing
                Case 104
                    tempresultstr = formatreading(optics.result.eqconsts(0), optics.result.numformat)
                    pdfPage.Canvas.DrawText("°Z:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                    pdfPage.Canvas.DrawText(tempresultstr, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                    currY += pageLineSpacing

                    pdfPage.Canvas.DrawText(lang.names(188), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                    pdfPage.Canvas.DrawText(optics.result.eqconsts(3).ToString("0.00"), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                    currY += pageLineSpacing
                    If CInt(scales.returnscale("purity").consts(3)) = 3 Then
                        pdfPage.Canvas.DrawText(lang.names(276), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                        pdfPage.Canvas.DrawText(optics.result.eqconsts(5).ToString("0.000"), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                        currY += pageLineSpacing
                    End If
                Case 105
                    tempresultstr = formatreading(optics.result.eqconsts(0), optics.result.numformat)
                    pdfPage.Canvas.DrawText(lang.names(274), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                    pdfPage.Canvas.DrawText(tempresultstr, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                    currY += pageLineSpacing
                Case 106
                    tempresultstr = formatreading(optics.result.eqconsts(0), optics.result.numformat)
                    pdfPage.Canvas.DrawText(lang.names(274), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                    pdfPage.Canvas.DrawText(tempresultstr, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                    currY += pageLineSpacing
            End Select

            resultstr = formatreading(optics.result.reading, optics.result.numformat)
            If optics.result.limitfailed(classmethods.classmethod.classlimits.parameters.reading) Then
                resultstr &= " (*)"
            End If
            pdfPage.Canvas.DrawText(lang.names(17) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            pdfPage.Canvas.DrawText(resultstr, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            currY += pageLineSpacing

            ' Temp / OD / Stability
            pdfPage.Canvas.DrawText(lang.names(53) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            pdfPage.Canvas.DrawText(optics.result.stabstatus, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText(lang.names(22) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            resultstr = optics.result.temp(0).ToString("0.0") & "°C"
            If optics.result.limitfailed(classmethods.classmethod.classlimits.parameters.temp) Then
                resultstr &= " (*)"
            End If
            pdfPage.Canvas.DrawText(resultstr, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText(lang.names(212) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            resultstr = optics.result.od.ToString("0.0")
            If optics.result.limitfailed(classmethods.classmethod.classlimits.parameters.od) Then
                resultstr &= " (*)"
            End If
            pdfPage.Canvas.DrawText(resultstr, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            currY += pageLineSpacing

            outputlimitfailnote(optics.result)

            Return result
        End Function

        ''' <summary>
        ''' Draws a table title and column headings at currY. For equation 104 it switches to six
        ''' columns just for the headings and restores four before returning, so the shared tab
        ''' fields are back in four-column layout for the next caller.
        ''' </summary>
        Public Function outputcompactresultheader(Optional ByVal title As String = "", Optional ByVal scaleequation As Integer = 0, Optional ByVal includetimedate As Boolean = True) As Boolean
            Dim result As Boolean
            Dim headertitle As String = title

            If title = "" Then
                headertitle = lang.dialogs(359)
            Else
                headertitle = title
            End If
            If scaleequation = 104 Then
                calcTab6Cols()
            End If
            pdfPage.Canvas.DrawText(headertitle, fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
            pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + (1.5 * toMM), pageWidth - pageLeftMargin, currY + (1.5 * toMM))
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText(lang.names(32), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            pdfPage.Canvas.DrawText(lang.names(17), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            ' TrimEnd removes trailing colons from the label, so "Temp:" becomes "Temp" before "
            ' (°C)" is added.
            pdfPage.Canvas.DrawText(lang.names(91).TrimEnd(":") & " (°C)", fntNormal, Nothing, brushBlack, pageTabBPos, currY)
            pdfPage.Canvas.DrawText(lang.names(212), fntNormal, Nothing, brushBlack, pageTabCPos, currY)
            If scaleequation = 104 Then
                pdfPage.Canvas.DrawText(lang.names(188).TrimEnd(":"), fntNormal, Nothing, brushBlack, pageTabDPos, currY)
                pdfPage.Canvas.DrawText("°z", fntNormal, Nothing, brushBlack, pageTabEPos, currY)
            End If
            If scaleequation = 104 Then
                calcTab4Cols()
            End If
            currY += pageLineSpacing

            Return result
        End Function

        ''' <summary>
        ''' Draws one table row for a result. Limit markers are added only on the averaged row,
        ''' whose first column shows a label instead of time and date. Like the header, it brackets
        ''' six-column drawing with calcTab6Cols and calcTab4Cols.
        ''' </summary>
        Public Function outputsingleresultcompact(ByVal result As optics.classresult, Optional ByVal averagedresult As Boolean = False, Optional ByVal scaleequation As Integer = 0) As Boolean
            Dim outputok As Boolean
            Dim resultstr As String
            Dim tempresultstr As String

            If scaleequation = 104 Then
                calcTab6Cols()
            End If

            If averagedresult = False Then
                pdfPage.Canvas.DrawText(result.datenum.ToString("HH:mm:ss") & " " & result.rdate, fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            Else
                pdfPage.Canvas.DrawText(lang.dialogs(467) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            End If

            resultstr = formatreading(result.reading, result.numformat)
            If averagedresult Then
                If result.limitfailed(classmethods.classmethod.classlimits.parameters.reading) Then
                    resultstr &= " (*)"
                End If
            End If
            pdfPage.Canvas.DrawText(resultstr, fntNormal, Nothing, brushBlack, pageTabAPos, currY)

            tempresultstr = result.temp(0).ToString("0.0")
            If averagedresult Then
                If result.limitfailed(classmethods.classmethod.classlimits.parameters.temp) Then
                    tempresultstr &= " (*)"
                End If
            End If
            pdfPage.Canvas.DrawText(tempresultstr, fntNormal, Nothing, brushBlack, pageTabBPos, currY)

            tempresultstr = result.od.ToString("0.0")
            If averagedresult Then
                If result.limitfailed(classmethods.classmethod.classlimits.parameters.od) Then
                    tempresultstr &= " (*)"
                End If
            End If
            pdfPage.Canvas.DrawText(tempresultstr, fntNormal, Nothing, brushBlack, pageTabCPos, currY)
            If scaleequation = 104 Then
                pdfPage.Canvas.DrawText(result.eqconsts(3).ToString("0.00"), fntNormal, Nothing, brushBlack, pageTabDPos, currY)
                tempresultstr = formatreading(result.eqconsts(0), result.numformat)
                pdfPage.Canvas.DrawText(tempresultstr, fntNormal, Nothing, brushBlack, pageTabEPos, currY)
            End If

            currY += pageLineSpacing
            If scaleequation = 104 Then
                calcTab4Cols()
            End If

            Return outputok
        End Function

        ''' <summary>
        ''' Writes summary rows (optional mean, standard deviation, minimum, maximum, spread) under
        ''' the result table. Each array needs at least three entries, and five when scaleequation
        ''' is 104. dforms gives a number format per column.
        ''' </summary>
        Public Function outputanalysis(ByVal noofresults As Integer, _
                                       ByVal dforms() As Integer, _
                                       ByVal mean() As Double, _
                                       ByVal min() As Double, _
                                       ByVal max() As Double, _
                                       ByVal spread() As Double, _
                                       ByVal stddev() As Double, _
                                       ByVal scaleequation As Integer, _
                                       ByVal showmean As Boolean, _
                                       ByVal includepadding As Boolean) As Boolean
            Dim ypos As Single
            Dim resultstr As String
            Dim result As Boolean

            If scaleequation = 104 Then
                calcTab6Cols()
            End If

            If includepadding Then
                currY += pageLineSpacing
            End If

            ypos = currY

            ' The mean row fills only the first three value columns, even in six-column mode.
            If showmean Then
                pdfPage.Canvas.DrawText(lang.names(117), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                resultstr = formatreading(mean(0), dforms(0))
                pdfPage.Canvas.DrawText(resultstr, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                resultstr = formatreading(mean(1), dforms(1))
                pdfPage.Canvas.DrawText(resultstr, fntNormal, Nothing, brushBlack, pageTabBPos, currY)
                resultstr = formatreading(mean(2), dforms(2))
                pdfPage.Canvas.DrawText(resultstr, fntNormal, Nothing, brushBlack, pageTabCPos, currY)
                currY += pageLineSpacing
            End If

            pdfPage.Canvas.DrawText(lang.names(118), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            ' A standard deviation needs at least two readings, so a single result prints dashes.
            ' Its format code is the column's code plus 16.
            If noofresults > 1 Then
                resultstr = formatreading(stddev(0), dforms(0) + 16)
                pdfPage.Canvas.DrawText(resultstr, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                resultstr = formatreading(stddev(1), dforms(1) + 16)
                pdfPage.Canvas.DrawText(resultstr, fntNormal, Nothing, brushBlack, pageTabBPos, currY)
                resultstr = formatreading(stddev(2), dforms(2) + 16)
                pdfPage.Canvas.DrawText(resultstr, fntNormal, Nothing, brushBlack, pageTabCPos, currY)
                If scaleequation = 104 Then
                    resultstr = formatreading(stddev(3), dforms(3) + 16)
                    pdfPage.Canvas.DrawText(resultstr, fntNormal, Nothing, brushBlack, pageTabDPos, currY)
                    resultstr = formatreading(stddev(4), dforms(4) + 16)
                    pdfPage.Canvas.DrawText(resultstr, fntNormal, Nothing, brushBlack, pageTabEPos, currY)
                End If
            Else
                pdfPage.Canvas.DrawText("-", fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                pdfPage.Canvas.DrawText("-", fntNormal, Nothing, brushBlack, pageTabBPos, currY)
                pdfPage.Canvas.DrawText("-", fntNormal, Nothing, brushBlack, pageTabCPos, currY)
                If scaleequation = 104 Then
                    pdfPage.Canvas.DrawText("-", fntNormal, Nothing, brushBlack, pageTabDPos, currY)
                    pdfPage.Canvas.DrawText("-", fntNormal, Nothing, brushBlack, pageTabEPos, currY)
                End If
            End If
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText(lang.names(115), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            resultstr = formatreading(min(0), dforms(0))
            pdfPage.Canvas.DrawText(resultstr, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            resultstr = formatreading(min(1), dforms(1))
            pdfPage.Canvas.DrawText(resultstr, fntNormal, Nothing, brushBlack, pageTabBPos, currY)
            resultstr = formatreading(min(2), dforms(2))
            pdfPage.Canvas.DrawText(resultstr, fntNormal, Nothing, brushBlack, pageTabCPos, currY)
            If scaleequation = 104 Then
                resultstr = formatreading(min(3), dforms(3))
                pdfPage.Canvas.DrawText(resultstr, fntNormal, Nothing, brushBlack, pageTabDPos, currY)
                resultstr = formatreading(min(4), dforms(4))
                pdfPage.Canvas.DrawText(resultstr, fntNormal, Nothing, brushBlack, pageTabEPos, currY)
            End If
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText(lang.names(116), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            resultstr = formatreading(max(0), dforms(0))
            pdfPage.Canvas.DrawText(resultstr, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            resultstr = formatreading(max(1), dforms(1))
            pdfPage.Canvas.DrawText(resultstr, fntNormal, Nothing, brushBlack, pageTabBPos, currY)
            resultstr = formatreading(max(2), dforms(2))
            pdfPage.Canvas.DrawText(resultstr, fntNormal, Nothing, brushBlack, pageTabCPos, currY)
            If scaleequation = 104 Then
                resultstr = formatreading(max(3), dforms(3))
                pdfPage.Canvas.DrawText(resultstr, fntNormal, Nothing, brushBlack, pageTabDPos, currY)
                resultstr = formatreading(max(4), dforms(4))
                pdfPage.Canvas.DrawText(resultstr, fntNormal, Nothing, brushBlack, pageTabEPos, currY)
            End If
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText(lang.names(124), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            resultstr = formatreading(spread(0), dforms(0))
            pdfPage.Canvas.DrawText(resultstr, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            resultstr = formatreading(spread(1), dforms(1))
            pdfPage.Canvas.DrawText(resultstr, fntNormal, Nothing, brushBlack, pageTabBPos, currY)
            resultstr = formatreading(spread(2), dforms(2))
            pdfPage.Canvas.DrawText(resultstr, fntNormal, Nothing, brushBlack, pageTabCPos, currY)
            If scaleequation = 104 Then
                resultstr = formatreading(spread(3), dforms(3))
                pdfPage.Canvas.DrawText(resultstr, fntNormal, Nothing, brushBlack, pageTabDPos, currY)
                resultstr = formatreading(spread(4), dforms(4))
                pdfPage.Canvas.DrawText(resultstr, fntNormal, Nothing, brushBlack, pageTabEPos, currY)
            End If
            currY += pageLineSpacing

            ' Tabs return to four columns before the limit note. That note reads the global
            ' optics.result, not the rows summarised here.
            If scaleequation = 104 Then
                calcTab4Cols()
            End If

            ' Note for limit fails if they occured
            outputlimitfailnote(optics.result)

            Return result
        End Function

        ''' <summary>
        ''' Prints the explanation for the " (*)" markers when limlo + limhi is above zero, then
        ''' moves down one line. It always returns False.
        ''' </summary>
        Public Function outputlimitfailnote(ByVal result As optics.classresult) As Boolean
            ' Note for limit fails if they occured
            If (result.limlo + result.limhi) > 0 Then
                pdfPage.Canvas.DrawText("(*) " & lang.dialogs(360), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                currY += pageLineSpacing
            End If

            Return False
        End Function

        ''' <summary>
        ''' Runs after every page exists, so "page k of n" can use the final count. Pages are
        ''' 1-based in the text and 0-based in the collection.
        ''' </summary>
        Public Sub outputfooters(ByVal currenttime As DateTime)
            ' pages now exist, output time and page no correctly
            For k = 1 To pdfDoc.Pages.Count
                outputfooter(pdfDoc.Pages(k - 1), currenttime, k, pdfDoc.Pages.Count)
            Next
        End Sub

        ''' <summary>
        ''' Draws on the current page only, with the time taken when it is drawn. A page number,
        ''' when given, is printed without a total.
        ''' </summary>
        Public Function outputfooter(Optional ByVal pageno As Integer = 0) As Boolean
            Dim result As Boolean
            Dim time As String

            ' The rule sits at 297 − 20 = 277 mm and the text at 282 mm. This overwrites currY, so
            ' nothing should follow on this page.
            currY = pageHeight - pageTopMargin

            pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY, pageWidth - pageLeftMargin, currY)
            currY += 5 * toMM

            time = Now.ToString(config.datetime.currentdateformat() & " HH:mm:ss")
            If pageno > 0 Then
                time &= " - " & lang.names(337) & " " & pageno.ToString 'Page of (only one page office report!), Replacement string - doesn't need fixing like the ls lang files
            End If

            pdfPage.Canvas.DrawText(time, fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            ' BottomRight alignment anchors the file name's right edge at the right margin.
            pdfPage.Canvas.DrawText(filename, fntNormal, Nothing, brushBlack, pageWidth - pageLeftMargin, currY, , _
                                    PDFTextAlign.BottomRight)

            Return result
        End Function

        ''' <summary>
        ''' Used by outputfooters to stamp any page with one shared time and a "page of total"
        ''' label. It moves currY the same way the single-page overload does.
        ''' </summary>
        Public Function outputfooter(ByRef page As PDFPage, ByVal footertimedate As DateTime, ByVal pageno As Integer, ByVal noofpages As Integer) As Boolean
            Dim result As Boolean
            Dim time As String

            currY = pageHeight - pageTopMargin

            page.Canvas.DrawLine(penBlack, pageLeftMargin, currY, pageWidth - pageLeftMargin, currY)
            currY += 5 * toMM

            time = footertimedate.ToString(config.datetime.currentdateformat() & " HH:mm:ss")
            If pageno > 0 Then
                time &= " - " & lang.names(337) & " " & pageno.ToString & lang.names(88) & noofpages.ToString 'Page and of (only one page office report!)
            End If

            page.Canvas.DrawText(time, fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            page.Canvas.DrawText(filename, fntNormal, Nothing, brushBlack, pageWidth - pageLeftMargin, currY, , _
                                    PDFTextAlign.BottomRight)

            Return result
        End Function

        ''' <summary>
        ''' Saves to path &amp; filename and disposes the document. No drawing is valid until
        ''' createnewpdf opens a new one.
        ''' </summary>
        Public Function outputfinished() As Boolean
            pdfDoc.Save(path & filename)
            pdfDoc.Dispose()

            Dim result As Boolean
            Return result
        End Function
#End Region

#Region "Report output"
        ''' <summary>
        ''' Lists method numbers and names in up to two columns of 32 under a header. More than 64
        ''' methods shows a dialog and produces no file. The folder comes from the current year and
        ''' month.
        ''' </summary>
        Public Function outputmethodlist(ByVal _path As String, ByVal _filename As String) As Boolean
            Dim methodlist(2, 200) As String
            Dim col1X As Single
            Dim col2X As Single
            Dim currY_at_col2 As Single
            Dim noofitems As Integer = 0
            Dim result As Boolean

            ' When hidenom is non-zero, the first two methods are skipped and numbering restarts
            ' at 001: k = 2 gives "001".
            If methods.hidenom = 0 Then
                For k = 0 To methods.items.Count - 1
                    methodlist(0, noofitems) = (k + 1).ToString("000")
                    methodlist(1, noofitems) = methods.items(k).name
                    noofitems += 1
                Next
            Else
                For k = 2 To methods.items.Count - 1
                    methodlist(0, noofitems) = (k - 1).ToString("000")
                    methodlist(1, noofitems) = methods.items(k).name
                    noofitems += 1
                Next
            End If

            ' 1-32 on first column, 33-64 on second column
            If noofitems <= 64 Then
                path = "\SDMemory\PRILATEC\User\" & _
                            "\PDFs\" & _
                            Now.Year.ToString("0000") & "\" & _
                            Now.Month.ToString("00") & "\"
                filename = _filename

                If createnewpdf(path, filename, True) Then
                    outputheader(False)

                    pdfPage.Canvas.DrawText(lang.names(140), fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
                    pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + (1.5 * toMM), pageWidth - pageLeftMargin, currY + (1.5 * toMM))
                    currY += pageLineSpacing

                    pdfPage.Canvas.DrawText(lang.names(266), fntNormal, Nothing, brushBlack, pageLeftMargin, currY) ' Col column
                    ' Substring drops the last character of the name label.
                    pdfPage.Canvas.DrawText(lang.names(76).Substring(0, lang.names(76).Length - 1), fntNormal, Nothing, brushBlack, pageTabAPos - (20 * toMM), currY) ' Name column
                    If noofitems > 32 Then
                        pdfPage.Canvas.DrawText(lang.names(266), fntNormal, Nothing, brushBlack, pageTabBPos, currY) ' Col column
                        pdfPage.Canvas.DrawText(lang.names(76).Substring(0, lang.names(76).Length - 1), fntNormal, Nothing, brushBlack, pageTabCPos - (20 * toMM), currY) ' Name column
                    End If
                    currY += pageLineSpacing

                    ' The second column restarts at the Y saved below the headings. With 40 items,
                    ' entries 0–31 fill the left column and 32–39 start again at the top on the
                    ' right.
                    currY_at_col2 = currY
                    For k = 0 To noofitems - 1
                        If k < 32 Then
                            col1X = pageLeftMargin
                            col2X = pageTabAPos - (20 * toMM)
                        Else
                            col1X = pageTabBPos
                            col2X = pageTabCPos - (20 * toMM)
                        End If
                        If k = 32 Then
                            currY = currY_at_col2
                        End If

                        pdfPage.Canvas.DrawText(methodlist(0, k), fntNormal, Nothing, brushBlack, col1X, currY)
                        pdfPage.Canvas.DrawText(methodlist(1, k), fntNormal, Nothing, brushBlack, col2X, currY)
                        currY += pageLineSpacing
                    Next

                    ' footer
                    outputfooter()

                    outputfinished()
                End If
            Else
                msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(246, 3), lang.keyrefsmuli({1, 0, 0, 0}), 2, False, False, False, False, False)
            End If

            Return result
        End Function

        ''' <summary>
        ''' One-page calibration report showing the last zero and span dates with their details,
        ''' then blank signature and date lines. The folder comes from the current year and month.
        ''' </summary>
        Public Function outputcalibreport(ByVal _path As String, ByVal _filename As String) As Boolean
            Dim result As Boolean

            path = "\SDMemory\PRILATEC\User\" & _
                        "\PDFs\" & _
                        Now.Year.ToString("0000") & "\" & _
                        Now.Month.ToString("00") & "\"
            filename = _filename

            result = createnewpdf(path, filename, True)
            If result Then
                outputheader(False)

                ' Zero 
                pdfPage.Canvas.DrawText(lang.dialogs(96), fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + (1.5 * toMM), pageWidth - pageLeftMargin, currY + (1.5 * toMM))
                currY += pageLineSpacing

                currY += pageLineSpacing

                pdfPage.Canvas.DrawText(lang.dialogs(97), fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
                currY += pageLineSpacing

                ' Last Zero
                pdfPage.Canvas.DrawText(lang.names(136), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(config.datetime.datestrformat(calib.current.lastzerodate), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing

                ' Last Zero details
                pdfPage.Canvas.DrawText(lang.names(246) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(calib.current.lastzerodetails, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing

                currY += pageLineSpacing

                ' Span calibration 
                pdfPage.Canvas.DrawText(lang.dialogs(98), fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
                currY += pageLineSpacing

                ' Last span
                pdfPage.Canvas.DrawText(lang.names(136), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(config.datetime.datestrformat(calib.current.lastspandate), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing

                ' Last span details
                pdfPage.Canvas.DrawText(lang.names(246) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(calib.current.lastspandetails, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing

                currY += pageLineSpacing
                currY += pageLineSpacing

                ' Signiture
                pdfPage.Canvas.DrawText(lang.dialogs(99), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText("..................................", fntNormal, Nothing, brushBlack, pageTabAPos, currY)

                currY += pageLineSpacing

                currY += pageLineSpacing

                ' Date
                pdfPage.Canvas.DrawText(lang.names(136), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText("..................................", fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing

                ' footer
                outputfooter()

                outputfinished()
            End If

            Return result
        End Function

        ''' <summary>
        ''' One-page report of hardware, component software versions, language pack and network
        ''' settings. The DHCP and IP strings are printed exactly as the caller passes them.
        ''' </summary>
        Public Function outputinstrumentinforeport(ByVal _path As String, ByVal _filename As String, ByVal softwareinfo As classInstrument.classInformation, ByVal dhcpenabled As String, ByVal ipaddress As String) As Boolean
            Dim result As Boolean
            Dim phys() As String
            Dim notecounter As Integer

            path = "\SDMemory\PRILATEC\User\PDFs\" & _
                        Now.Year.ToString("0000") & "\" & _
                        Now.Month.ToString("00") & "\"
            filename = _filename

            If createnewpdf(path, filename, True) Then
                outputheader(False)

                pdfPage.Canvas.DrawText("Instrument Information", fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + (1.5 * toMM), pageWidth - pageLeftMargin, currY + (1.5 * toMM))
                currY += pageLineSpacing

                currY += pageLineSpacing

                ' Hardware information
                pdfPage.Canvas.DrawText("Hardware", fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
                currY += pageLineSpacing

                pdfPage.Canvas.DrawText("Serial No:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(instrument.serialno, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing

                pdfPage.Canvas.DrawText("Model:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(instrument.model, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing

                ' Software information
                pdfPage.Canvas.DrawText("Software", fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
                currY += pageLineSpacing

                pdfPage.Canvas.DrawText("Application:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(softwareinfo.application.outputcodever & " Rev. " & softwareinfo.application.outputrev, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing

                pdfPage.Canvas.DrawText("Hardware:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(softwareinfo.hardware.outputcodever & " Rev. " & softwareinfo.hardware.outputrev, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing

                ' A value of "none" means no notes. Otherwise modlist is split on tabs, and each
                ' part gets its own line under a single label.
                If instrument.modlist <> "none" Then
                    phys = instrument.modlist.Split(ControlChars.Tab)
                    pdfPage.Canvas.DrawText("Additional Notes:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                    For notecounter = 0 To phys.Count - 1
                        pdfPage.Canvas.DrawText(phys(notecounter), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                        currY += pageLineSpacing
                    Next
                End If

                pdfPage.Canvas.DrawText("Keypad:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(softwareinfo.keypad.outputcodever, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing

                pdfPage.Canvas.DrawText("TEC:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(softwareinfo.tecboard.outputcodever & " Rev. " & softwareinfo.tecboard.outputrev, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing

                pdfPage.Canvas.DrawText("Platform:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(softwareinfo.platform.outputcodever & " Rev. " & softwareinfo.platform.outputrev, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing

                pdfPage.Canvas.DrawText("Language:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(lang.code & _
                                        "-" & lang.version & _
                                        " Rev. " & lang.revision, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing

                currY += pageLineSpacing

                pdfPage.Canvas.DrawText("Network", fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
                currY += pageLineSpacing

                pdfPage.Canvas.DrawText("DHCP:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(dhcpenabled, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing

                pdfPage.Canvas.DrawText("IP Address:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(ipaddress, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing

                ' footer
                outputfooter()

                outputfinished()
            End If

            Return result
        End Function

        ''' <summary>
        ''' Reports the last service event, the recommended frequency, the next-due text and the
        ''' last backup time.
        ''' </summary>
        Public Function outputinstrumentmaintenancereport(ByVal _path As String, ByVal _filename As String) As Boolean
            Dim result As Boolean

            path = "\SDMemory\PRILATEC\User\PDFs\" & _
                        Now.Year.ToString("0000") & "\" & _
                        Now.Month.ToString("00") & "\"
            filename = _filename

            result = createnewpdf(path, filename, True)
            If result Then
                outputheader(False)

                pdfPage.Canvas.DrawText(lang.names(289), fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + (1.5 * toMM), pageWidth - pageLeftMargin, currY + (1.5 * toMM))
                currY += pageLineSpacing

                currY += pageLineSpacing

                pdfPage.Canvas.DrawText(lang.dialogs(428), fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
                currY += pageLineSpacing

                pdfPage.Canvas.DrawText(lang.names(136), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(maintenance.serviceinspection.lastservice.timedate.ToString(config.datetime.currentdateformat), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                pdfPage.Canvas.DrawText(lang.names(89), fntNormal, Nothing, brushBlack, pageTabBPos, currY)
                pdfPage.Canvas.DrawText(maintenance.serviceinspection.lastservice.timedate.ToString("HH:mm:ss"), fntNormal, Nothing, brushBlack, pageTabCPos, currY)
                currY += pageLineSpacing

                pdfPage.Canvas.DrawText(lang.names(292) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(maintenance.serviceinspection.lastservice.reportno, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing

                pdfPage.Canvas.DrawText(lang.names(293) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(maintenance.serviceinspection.lastservice.engineer, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing

                pdfPage.Canvas.DrawText(lang.names(294) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(maintenance.serviceinspection.lastservice.engineercompany, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing

                pdfPage.Canvas.DrawText(lang.names(296) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                ' The authorisation level chooses one of three labels. Any value other than the
                ' two named ones prints the third.
                If maintenance.serviceinspection.lastservice.engineerauthorisation = classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.official Then
                    pdfPage.Canvas.DrawText(lang.names(308), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                ElseIf maintenance.serviceinspection.lastservice.engineerauthorisation = classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.authorised Then
                    pdfPage.Canvas.DrawText(lang.names(307), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                Else
                    pdfPage.Canvas.DrawText(lang.names(306), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                End If
                currY += pageLineSpacing

                pdfPage.Canvas.DrawText(lang.names(295) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(maintenance.serviceinspection.recommendedfrequencystring(99, False), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing

                pdfPage.Canvas.DrawText(maintenance.serviceinspection.daysuntilnextdue(False), fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
                currY += pageLineSpacing

                currY += pageLineSpacing

                ' Last backup
                pdfPage.Canvas.DrawText(lang.dialogs(430), fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
                currY += pageLineSpacing

                ' Last Backup
                pdfPage.Canvas.DrawText(lang.names(136), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                ' lastbackup is read by position: its first eight characters are the date, and
                ' everything from index 9 is the time, skipping the character at index 8. A
                ' shorter string throws.
                pdfPage.Canvas.DrawText(config.datetime.datestrformat(syslog.lastbackup.Substring(0, 8)), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                pdfPage.Canvas.DrawText(lang.names(89), fntNormal, Nothing, brushBlack, pageTabBPos, currY)
                pdfPage.Canvas.DrawText(syslog.lastbackup.Substring(9), fntNormal, Nothing, brushBlack, pageTabCPos, currY)
                currY += pageLineSpacing

                ' footer
                outputfooter()

                outputfinished()
            End If

            Return result
        End Function
#End Region

#Region "Output result"
        ''' <summary>
        ''' Creates the User folder if it is missing, then returns True as soon as any *.pdf is
        ''' found two levels below PDFs. Both loops exit on the first hit.
        ''' </summary>
        Public Function localfilesavailable() As Boolean
            Dim resultsdir As DirectoryInfo
            Dim serialnos(), datestamps() As DirectoryInfo
            Dim pdffiles As FileInfo()
            Dim findactualfile As Boolean

            findactualfile = False

            resultsdir = New DirectoryInfo("\SDMemory\PRILATEC\User\")
            If resultsdir.Exists = False Then resultsdir.Create()

            ' resultsdir probably physically doesn't have to exist yet on first save, create it if not
            If Directory.Exists("\SDMemory\PRILATEC\User\PDFs") Then
                resultsdir = New DirectoryInfo("\SDMemory\PRILATEC\User\PDFs")

                ' Find the first file
                serialnos = resultsdir.GetDirectories()
                For serialiter = 0 To serialnos.Length - 1
                    datestamps = serialnos(serialiter).GetDirectories
                    For resulttimeiter = 0 To datestamps.Length - 1
                        pdffiles = datestamps(resulttimeiter).GetFiles("*.pdf")
                        If pdffiles.Length > 0 Then
                            findactualfile = True
                            Exit For
                        End If
                    Next
                    If findactualfile Then
                        Exit For
                    End If
                Next
            End If

            Return findactualfile
        End Function

        ''' <summary>
        ''' Builds a multi-result report: header, read info without per-reading lines, one table row
        ''' per result with page breaks, then the statistics block. Footers are added last.
        ''' lastResults must hold at least one entry because lastResults(0) supplies the format
        ''' codes.
        ''' </summary>
        Public Function createmulti(ByVal lastResults As List(Of optics.classresult), _
                                    ByVal mean() As Double, _
                                    ByVal min() As Double, _
                                    ByVal max() As Double, _
                                    ByVal spread() As Double, _
                                    ByVal stddev() As Double, _
                                    Optional ByVal _path As String = "", _
                                    Optional ByVal _filename As String = "") As Boolean
            Dim result As Boolean
            Dim datatypes() As Integer
            Dim k As Integer
            Dim dataarray() As String
            Dim datestr As String
            If _path = "" Then
                _path = "\SDMemory\PRILATEC\User\" & _
                            "\PDFs\" & _
                            optics.result.datenum.Year.ToString("0000") & "\" & _
                            optics.result.datenum.Month.ToString("00") & "\"
            End If
            result = createnewpdf(_path, _filename, True)

            If result Then
                ' Header
                outputheader()

                ' Result info
                outputreadinfo(True)

                ' Result header
                outputcompactresultheader("", methods.selectedmethod.scaleequation)
                For k = 0 To lastResults.Count - 1

                    ' Add new page according to the output - the header calculated in the output at the bottom
                    ' Adds new page if less than 10mm from bottom margin
                    If currY > (pageHeight - pageTopMargin - (10 * toMM)) Then
                        pdfPage = pdfDoc.AddPage()
                        pdfPage.Size = PDFPageSize.A4
                        currY = pageTopMargin
                        outputcompactresultheader("", methods.selectedmethod.scaleequation)
                    End If

                    ' Always six slots. Only the first four are drawn unless scaleequation is 104.
                    ReDim dataarray(5)
                    dataarray(0) = lastResults(k).time & " " & lastResults(k).datenum.ToString(config.datetime.currentdateformat())
                    dataarray(1) = lastResults(k).formattedreading
                    dataarray(2) = lastResults(k).temp(0).ToString("0.0")
                    dataarray(3) = lastResults(k).od.ToString("0.0")
                    If methods.selectedmethod.scaleequation = 104 Then
                        dataarray(4) = lastResults(k).eqconsts(3).ToString("0.00")
                        datestr = formatreading(lastResults(k).eqconsts(0), lastResults(k).numformat)
                        dataarray(5) = datestr
                    End If
                    outputsinglemultiresult(dataarray, methods.selectedmethod.scaleequation)
                Next

                ' Analysis calculation
                ' Adds new page if less than 10mm from bottom margin
                If currY > (pageHeight - pageTopMargin - (10 * toMM) - (pageLineSpacing * 3)) Then
                    ' Create new page if not enough space available to put as much as one result on there
                    pdfPage = pdfDoc.AddPage()
                    pdfPage.Size = PDFPageSize.A4
                    currY = pageTopMargin
                    ' The statistics block needs more room, so its threshold is 267 mm minus three
                    ' line spacings (18 mm), which is 249 mm.
                    outputcompactresultheader("", methods.selectedmethod.scaleequation, False)
                End If

                ' Format codes line up with the analysis columns: reading, temperature, OD, column
                ' D and column E. Column E uses the reading format, matching how that column's
                ' value is formatted in each row.
                datatypes = {lastResults(0).numformat, 19, 19, 35, lastResults(0).numformat}
                pdfoutput.outputanalysis(lastResults.Count, _
                                         datatypes, _
                                        mean, _
                                        min, _
                                        max, _
                                        spread, _
                                        stddev, _
                                        methods.selectedmethod.scaleequation, _
                                        True, _
                                        False)

                ' Output footers - have to do it at the end because the page no wont be known until the end
                outputfooters(Now)

                outputfinished()
            End If

            Return result
        End Function

        ''' <summary>
        ''' Draws one pre-formatted table row. ta needs four entries, or six when scaleequation is
        ''' 104, and the tabs are restored to four columns before returning.
        ''' </summary>
        Public Function outputsinglemultiresult(ByVal ta() As String, ByVal scaleequation As Integer) As Boolean
            Dim result As Boolean

            If scaleequation = 104 Then
                calcTab6Cols()
            End If

            pdfPage.Canvas.DrawText(ta(0), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            pdfPage.Canvas.DrawText(ta(1), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            pdfPage.Canvas.DrawText(ta(2), fntNormal, Nothing, brushBlack, pageTabBPos, currY)
            pdfPage.Canvas.DrawText(ta(3), fntNormal, Nothing, brushBlack, pageTabCPos, currY)
            If scaleequation = 104 Then
                pdfPage.Canvas.DrawText(ta(4), fntNormal, Nothing, brushBlack, pageTabDPos, currY)
                pdfPage.Canvas.DrawText(ta(5), fntNormal, Nothing, brushBlack, pageTabEPos, currY)
            End If
            currY += pageLineSpacing

            If scaleequation = 104 Then
                calcTab4Cols()
            End If

            Return result
        End Function
#End Region

#Region "Reset page"
        ''' <summary>
        ''' Resets tabs A to C to the four-column positions of 62.5, 105 and 147.5 mm. Every
        ''' six-column routine calls this before returning.
        ''' </summary>
        Private Sub calcTab4Cols()
            pageTabAPos = pageLeftMargin + (((pageWidth / 2) - pageLeftMargin) / 2)
            pageTabBPos = pageWidth / 2
            pageTabCPos = pageTabBPos + (((pageWidth / 2) - pageLeftMargin) / 2)
        End Sub

        ''' <summary>
        ''' Keeps A at 62.5 mm and moves B and C to 88 and 114 mm. D and E already sit at 139 and
        ''' 164.5 mm from their initialisers.
        ''' </summary>
        Private Sub calcTab6Cols()
            Dim colwidth As Single

            colwidth = ((pageWidth - pageTabAPos) - pageLeftMargin) / 5
            pageTabBPos = pageTabAPos + (colwidth * 1)
            pageTabCPos = pageTabAPos + (colwidth * 2)
        End Sub

        ''' <summary>
        ''' Adds a blank A4 page and resets the pen to the top margin. Any headings must be redrawn
        ''' by the caller.
        ''' </summary>
        Public Sub newpage()
            pdfPage = pdfDoc.AddPage()
            pdfPage.Size = PDFPageSize.A4
            currY = pageTopMargin
        End Sub
#End Region
    End Class

#End Region
    ''' <summary>
    ''' Filled by createpeltiericons, indexed by icon and then by colour, using the PELTIERICONS_
    ''' constants.
    ''' </summary>
    Public bm_peltiericons(7, 3) As Bitmap

    ''' <summary>
    ''' Cuts the peltier sprite sheet into 10×20-pixel bitmaps. Icons run across the sheet and
    ''' colours run down it.
    ''' </summary>
    Public Sub createpeltiericons()
        Dim sz As New Rectangle(0, 0, 10, 20)
        Dim destrec As Rectangle
        Dim w As Stopwatch = New Stopwatch

        w.Reset()
        w.Start()

        For icons = 0 To PELTIERICONS_CROSS
            For colours = PELTIERICONS_DANGER To PELTIERICONS_SUCCESS
                ' The source rectangle steps 10 pixels per icon and 20 per colour. For example,
                ' tick (5) in warning (1) is taken from x 50, y 20.
                destrec = New Rectangle(10 * icons, 20 * colours, 10, 20)
                bm_peltiericons(icons, colours) = New Bitmap(10, 20)
                Dim g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bm_peltiericons(icons, colours))
                ' In this DrawImage overload the first rectangle is the destination and the second
                ' the source. sz fills the whole new bitmap, and destrec picks the cell from the
                ' sheet.
                g.DrawImage(My.Resources.bm_peltiericons, sz, destrec, GraphicsUnit.Pixel)
                g.Dispose()
            Next
        Next

        w.Stop()
    End Sub

    ''' <summary>
    ''' Used in drawHeader as the gap between the title text and the info area.
    ''' </summary>
    Public Const ITEMSPACING As Integer = 4

#Region "Softkey options"
    Public Const SOFTKEY_OPT_GRAY As Integer = 0
    Public Const SOFTKEY_OPT_SOLID As Integer = 1
    Public Const SOFTKEY_OPT_CORNER As Integer = 2
    Public Const SOFTKEY_OPT_TOP As Integer = 3
#End Region

#Region "Peltier icons"
    ' Bitmaps for peltier icons - red, orange, green (danger,warning,success)
    Public Const PELTIERICONS_DANGER As Integer = 0
    Public Const PELTIERICONS_WARNING As Integer = 1
    Public Const PELTIERICONS_SUCCESS As Integer = 2
    ' 0 - icon (centre)
    ' 1 - wiggle0
    ' 2 - wiggle1
    ' 3 - wiggle2
    ' 4 - wiggle3
    ' 5 - tick
    ' 6 - cross
    Public Const PELTIERICONS_ICON As Integer = 0
    Public Const PELTIERICONS_WIGGLE0 As Integer = 1
    Public Const PELTIERICONS_WIGGLE1 As Integer = 2
    Public Const PELTIERICONS_WIGGLE2 As Integer = 3
    Public Const PELTIERICONS_WIGGLE3 As Integer = 4
    Public Const PELTIERICONS_TICK As Integer = 5
    Public Const PELTIERICONS_CROSS As Integer = 6
#End Region

    ''' <summary>
    ''' Shows the first line of the stick's \Update\_description.dat and asks for confirmation. A
    ''' dialog result of 4 logs the update, shows a progress message, copies the Update folder into
    ''' the User folder and launches the updater. Any other answer, or not exactly one stick,
    ''' returns False.
    ''' </summary>
    Public Function updatesoftware(ByVal g As System.Drawing.Graphics) As Boolean
        Dim usbstick As String = ""
        Dim updatedesc As String = ""
        Dim result As Boolean = True

        If usbdisk.singleusbdiskname(usbstick) Then
            ' Update info available, start install
            Dim sr As StreamReader
            sr = New StreamReader(usbstick & "\Update\_description.dat")
            updatedesc = sr.ReadToEnd
            ' Splitting on carriage return keeps only the description's first line, both in the
            ' prompt and in the log entry.
            Dim msgstring As String = lang.dialogsnext(239, 1) & vbCr & vbCr & updatedesc.Split(Chr(13))(0)
            If msgpopup.showdialog(lang.names(220), msgstring, lang.keyrefsmuli({1, 0, 18, 19}), 3, False, False, False, False, False) = 4 Then
                syslog.add(classsyslog.types.update, lang.dialogs(241) & " (" & updatedesc.Split(Chr(13))(0) & ").")
                DrawPopupMessage(g, lang.dialogs(242), stdfont, "")
                usbdisk.updatesoftwaredcopyfolder(New DirectoryInfo(usbstick & "\Update"))
                ' The copy finishes before the updater starts. The End that follows terminates
                ' this application immediately, so no code after it runs and the caller never gets
                ' a return value on this path.
                Process.Start("\SDMemory\Tools\Software Update.exe", "")
                End
            Else
                result = False
            End If
        Else
            result = False
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns False if the name contains any of &lt; &gt; / \ | ? * " or :. This is the same set
    ''' that createfilename replaces with "#".
    ''' </summary>
    Public Function validatefilename(ByVal filename As String) As Boolean
        Dim result As Boolean = True
        Dim specialchars() As String = {"<", ">", "/", "\", "|", "?", "*", Chr(34), Chr(58)}

        For Each specialchar In specialchars
            If filename.Contains(specialchar) Then
                result = False
                Exit For
            End If
        Next

        Return result
    End Function

#Region "Draw header"
    ''' <summary>
    ''' Repaints the title bar and title onto the target bitmap, then copies the header info bitmap
    ''' into the right-hand area.
    ''' </summary>
    Public Sub drawHeader(ByRef bmtarget As Bitmap, ByVal titletext As String)
        Dim g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bmtarget)

        ' This function acesses the same area of the header that the infobox writes to
        ' They can not be done at the same time or crap gets thrown on screen
        While headerinfoupdated
            ' Polls every 50 ms with no timeout. The flag must be cleared on the info-box side, or
            ' this call blocks indefinitely.
            Threading.Thread.Sleep(50)
        End While

        ' Header bar
        g.FillRectangle(New SolidBrush(globalheadercolour), 0, 0, 480 - headerinfowidth, headerheight)

        ' Titletext
        Dim thisstr As String = titletext
        ' For example, an info area 120 pixels wide leaves a 360-pixel bar. The title is trimmed
        ' with "..." to 360 − 4 − 12 = 344 pixels, since it starts 12 pixels in.
        trimstring(g, stdfont, thisstr, "...", 480 - headerinfowidth - ITEMSPACING - 12)
        g.DrawString(thisstr, stdfont, New SolidBrush(Color.White), 12, 8 + stdfontlangyoffset)
        g.DrawImage(headerinfobitmap, 480 - headerinfowidth, 0)
    End Sub
#End Region

    ''' <summary>
    ''' Averages each channel. The result is always opaque because FromArgb with three arguments
    ''' sets alpha to 255.
    ''' </summary>
    Public Function coloursaverage(ByVal colourA As Color, ByVal colourB As Color) As Color
        Dim r, g, b As Integer

        ' "/" gives a Double, and assigning it to an Integer rounds half to even. 200 and 100 give
        ' 150, 201 and 100 give 150, and 203 and 100 give 152.
        r = (CInt(colourA.R) + colourB.R) / 2
        g = (CInt(colourA.G) + colourB.G) / 2
        b = (CInt(colourA.B) + colourB.B) / 2
        If r > 255 Then r = 255
        If g > 255 Then g = 255
        If b > 255 Then b = 255

        Return Color.FromArgb(r, g, b)
    End Function

    ''' <summary>
    ''' Adds channels and clamps at 255. For example, red 200 + 100 becomes 255. Alpha is dropped as
    ''' in coloursaverage.
    ''' </summary>
    Public Function coloursadd(ByVal colourA As Color, ByVal colourB As Color) As Color
        Dim r, g, b As Integer

        r = CInt(colourA.R) + colourB.R
        g = CInt(colourA.G) + colourB.G
        b = CInt(colourA.B) + colourB.B
        If r > 255 Then r = 255
        If g > 255 Then g = 255
        If b > 255 Then b = 255

        Return Color.FromArgb(r, g, b)
    End Function

    ''' <summary>
    ''' Subtracts channels and clamps at 0. For example, 100 − 200 becomes 0.
    ''' </summary>
    Public Function colourssubtract(ByVal colourA As Color, ByVal colourB As Color) As Color
        Dim r, g, b As Integer

        r = CInt(colourA.R) - colourB.R
        g = CInt(colourA.G) - colourB.G
        b = CInt(colourA.B) - colourB.B
        If r < 0 Then r = 0
        If g < 0 Then g = 0
        If b < 0 Then b = 0

        Return Color.FromArgb(r, g, b)
    End Function

#Region "Open (printer / lims / other) port connections"
    ''' <summary>
    ''' Checks or opens the configured printer path before printing. Network mode connects by TCP
    ''' and writes a setup sequence. FTDI mode probes or re-enumerates the serial device. USB mode
    ''' sends an empty print job. Where a dialog retry loop is offered, it continues while the
    ''' dialog returns 8. Returns False if the printer is still unreachable.
    ''' </summary>
    Public Function openprinterconnection() As Boolean
        Dim reconnected As Boolean = True
        Dim ftdi_res_printer As FT_STATUS
        Dim ftdi_datatowrite As String
        Dim byteswrite() As Byte
        Dim result As Integer

        If config.record.printer = 4 Then
            ' A new TcpClient is created on every call, so it always starts unconnected and a
            ' connection attempt always follows. It goes to the configured address on port 9100.
            NetworkPrinterPort = New Net.Sockets.TcpClient()
            If NetworkPrinterPort.Client.Connected = False Then
                Try
                    NetworkPrinterPort.Connect(config.record.printeripaddress, 9100)
                Catch ex As Exception
                    reconnected = False
                End Try
            End If
            If reconnected Then
                If NetworkPrinterPort.Client.Connected Then
                    NetworkPrintedStream = NetworkPrinterPort.GetStream()

                    If NetworkPrintedStream.CanWrite Then
                        ' The prebuilt byte sequence pclseta4 is written as soon as the stream
                        ' opens, before any print data.
                        NetworkPrintedStream.Write(pclseta4, 0, pclseta4.Length)
                    Else
                        reconnected = False
                    End If
                Else
                    reconnected = False

                End If
            End If
        ElseIf config.record.printer = 1 Then
            ' A recorded serial number other than "-" with a zero handle means the device was seen
            ' before but is not open now, so re-enumeration is tried. Otherwise a space, CR and LF
            ' are written as a probe, and any non-OK status triggers re-enumeration.
            If (instrument.ftdiprintserialno <> "-") And (ftdi_print_handle = 0) Then
                ' COM port hasn't been identified but has been present before.
                ftdi_reconnectdevices(True)
            Else
                ' Port occurred at the start of this session, only interested in unexpected ejection
                ftdi_datatowrite = " " & vbCr & vbLf
                ftdi_res_printer = ftdi.commwrite(ftdi_print_handle, ftdi_datatowrite)
                If ftdi_res_printer <> FT_STATUS.FT_OK Then
                    ftdi_reconnectdevices(True)
                End If
            End If

            If ftdi_print_handle = 0 Then
                ' Each dialog answer of 8 triggers another re-enumeration. The loop ends on any
                ' other answer or once a handle appears, and the final handle decides the result.
                Do While (msgpopup.showdialog(lang.names(39), lang.dialogsnext(558, 1), lang.keyrefsmuli({1, 0, 0, 24}), 3, False, False, False, False, False) = 8)
                    ftdi_reconnectdevices(True)
                    If ftdi_print_handle <> 0 Then
                        Exit Do
                    End If
                Loop

                If ftdi_print_handle = 0 Then
                    reconnected = False
                Else
                    reconnected = True
                End If
            End If
        ElseIf config.record.printer = 2 Then
            ' A zero-length buffer is sent as a probe, so nothing is printed. DoEvents before each
            ' attempt keeps the interface responsive while the call blocks.
            ReDim byteswrite(-1)

            Application.DoEvents()
            result = USB_Printer_Print(byteswrite.Length, byteswrite)
            If result = 0 Then
                ' Try printing once more
                Application.DoEvents()
                result = USB_Printer_Print(byteswrite.Length, byteswrite)
            End If

            If result <> 0 Then
                Do While msgpopup.showdialog(lang.names(39), lang.dialogs(572), lang.keyrefsmuli({1, 0, 0, 24}), 3, False, False, False, False, False) = 8
                    Application.DoEvents()
                    result = USB_Printer_Print(byteswrite.Length, byteswrite)
                    If result = 0 Then
                        Exit Do
                    End If
                Loop
            End If
            If result <> 0 Then
                reconnected = False
            End If
        End If

        Return reconnected
    End Function

    ''' <summary>
    ''' Closes the stream before the client. NetworkPrinterPort must already exist, as
    ''' openprinterconnection creates it in network mode.
    ''' </summary>
    Public Sub closenetworkprinterconnection()
        If NetworkPrinterPort.Client.Connected Then
            NetworkPrintedStream.Close()
            NetworkPrinterPort.Close()
        End If
    End Sub

    ''' <summary>
    ''' Handles only the FTDI destination (limsdest 0), using the same probe-then-re-enumerate
    ''' pattern and dialog retry loop as the printer. Any other destination returns True without
    ''' checks.
    ''' </summary>
    Public Function opencsvconnection() As Boolean
        Dim reconnected As Boolean = True
        Dim ftdi_res_limsconnected As FT_STATUS
        Dim ftdi_datatowrite As String
        Dim chartosend As Integer

        If config.record.limsdest = 0 Then
            If ftdi_com_handle = 0 Then
                ' COM port hasn't been identified but has been present before.
                ftdi_reconnectdevices(True)
            Else
                ' Port occurred at the start of this session, only interested in unexpected ejection
                ftdi_datatowrite = ""
                chartosend = 0
                ' A zero-length FT_Write sends no data, but it returns a non-OK status if the
                ' device has gone.
                ftdi_res_limsconnected = FT_Write(ftdi_com_handle, ftdi_datatowrite, 0, chartosend)
                If ftdi_res_limsconnected <> FT_STATUS.FT_OK Then
                    ftdi_reconnectdevices(True)
                End If
            End If

            If ftdi_com_handle = 0 Then
                Do While (msgpopup.showdialog(lang.names(40), lang.dialogsnext(558, 1), lang.keyrefsmuli({1, 0, 0, 24}), 3, False, False, False, False, False) = 8)
                    ftdi_reconnectdevices(True)
                    If ftdi_com_handle <> 0 Then
                        Exit Do
                    End If
                Loop

                If ftdi_com_handle = 0 Then
                    reconnected = False
                Else
                    reconnected = True
                End If
            End If
        End If

        Return reconnected
    End Function
#End Region

#Region "Network functions"
    ''' <summary>
    ''' Only the first array element is used. Each dot-separated part is converted to one byte, so a
    ''' part above 255 throws an overflow error and more than four parts overrun the array. With
    ''' fewer than four parts the rest stay 0: "x.y" gives x.y.0.0.
    ''' </summary>
    Public Function stringarrayiptoipaddress(ByVal stringipaddress() As String) As System.Net.IPAddress
        Dim ipvals As String()
        Dim ipbytes() As Byte
        Dim i As Integer

        ipvals = stringipaddress(0).Split(".")
        ReDim ipbytes(3)
        For i = 0 To UBound(ipvals)
            ipbytes(i) = CType(ipvals(i), Byte)
        Next

        Return New System.Net.IPAddress(ipbytes)
    End Function

    ''' <summary>
    ''' Same conversion as stringarrayiptoipaddress, applied to a single string.
    ''' </summary>
    Public Function stringiptoipaddress(ByVal stringipaddress As String) As System.Net.IPAddress
        Dim ipvals As String()
        Dim ipbytes() As Byte
        Dim i As Integer

        ipvals = stringipaddress.Split(".")
        ReDim ipbytes(3)
        For i = 0 To UBound(ipvals)
            ipbytes(i) = CType(ipvals(i), Byte)
        Next

        Return New System.Net.IPAddress(ipbytes)
    End Function

    ''' <summary>
    ''' Runs the services command with "start TEL0:" or "stop TEL0:". It waits for that process to
    ''' exit, so the caller blocks until it finishes, and it always returns True.
    ''' </summary>
    Private Function telnetservicestartstop(ByVal startservice As Boolean) As Boolean
        Dim command As Process
        If startservice Then
            command = Process.Start("services", "start TEL0:")
        Else
            command = Process.Start("services", "stop TEL0:")
        End If
        command.Start()
        command.WaitForExit()
        command.Dispose()

        Return True
    End Function

    Public Function telnetservicestart() As Boolean
        Return telnetservicestartstop(True)
    End Function

    Public Function telnetservicestop() As Boolean
        Return telnetservicestartstop(False)
    End Function
#End Region
End Module

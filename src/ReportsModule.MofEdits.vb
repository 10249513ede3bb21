' Appends custom hardware-inventory class definitions to the site's MOF files in the hinv inbox
' folder, and imports MOF text through WMI. Each orchestrating sub reads the installation
' directory from the registry and points the module fields msPath, msPathToEdit and msPathEdited
' at a file in that folder. It then calls BackupMOF, runs one or more writer subs and finally
' calls RenameMOF; that order matters because the writers and helpers share those fields. When
' gsSCCMVer is "CM07", sms_def.mof goes through the same backup, write and rename steps; otherwise
' separate Write subs and SetSynonymPermissions are called. UploadMOFEdit sends a whole MOF file
' to the SMS_InventoryReport class.
Imports System.IO
Imports Microsoft.Win32

Partial Module ReportsModule


    ''' <summary>
    ''' Appends two report class blocks to the file at msPathToEdit: one keyed by account name, and
    ''' one listing share permission entries.
    ''' </summary>
    Private Sub AddLocalAdminEdit()
        ' The guard string is a line this sub writes itself further down. Nothing is written when
        ' CheckMOFforEdit returns True for it.
        If CheckMOFforEdit("Ralrato - Start Share Permissions") Then Exit Sub
        ' Passing True opens the file for appending, creating it if absent, so the blocks land
        ' after the existing content. The writer is created before the Try, so a failure to open
        ' the file is not caught here and reaches the caller.
        Dim objectWriter As New System.IO.StreamWriter(msPathToEdit, True)
        Try
            objectWriter.WriteLine("")
            objectWriter.WriteLine("// Ralrato - Start Local Administrator")
            objectWriter.WriteLine("//----------------------------------------------------")
            objectWriter.WriteLine("")
            ' Doubled quotes inside a VB string are written as a single quote character, so
            ' SMS_Class_ID(""x"") in the source becomes SMS_Class_ID("x") in the file.
            objectWriter.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""Local Administrator - Ralrato""), SMS_Class_ID(""Ralrato|Local_Admins|1.0"")]")
            objectWriter.WriteLine("")
            objectWriter.WriteLine("class ES_LocalAdmins: SMS_Class_Template")
            objectWriter.WriteLine("{")
            ' The key qualifier makes Account the only key of this class. vbTab separates the
            ' qualifier list from the property declaration.
            objectWriter.WriteLine("[SMS_Report(TRUE),key]" + vbTab + "string Account;")
            objectWriter.WriteLine("};")
            objectWriter.WriteLine("// Ralrato - End Local Administrator")
            objectWriter.WriteLine("")

            ' The second block follows in the same stream without an intermediate flush, so both
            ' blocks are written together.
            objectWriter.WriteLine("// Ralrato - Start Share Permissions")
            objectWriter.WriteLine("//----------------------------------------------------")
            objectWriter.WriteLine("")
            objectWriter.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""Share Permissions - Ralrato""), SMS_Class_ID(""Ralrato|Share_Permissions|1.0"")]")
            objectWriter.WriteLine("")
            objectWriter.WriteLine("class ES_SharePerms : SMS_Class_Template")
            objectWriter.WriteLine("{")
            ' Counter is the only key property, so each permission entry is told apart by this
            ' number, not by share or trustee.
            objectWriter.WriteLine("[SMS_Report(TRUE),key]" + vbTab + "uint32 Counter;")
            objectWriter.WriteLine("[SMS_Report(TRUE)]" + vbTab + "boolean Allowed;")
            objectWriter.WriteLine("[SMS_Report(TRUE)]" + vbTab + "string Type;")
            objectWriter.WriteLine("[SMS_Report(TRUE)]" + vbTab + "string ShareName;")
            objectWriter.WriteLine("[SMS_Report(TRUE)]" + vbTab + "string Domain;")
            objectWriter.WriteLine("[SMS_Report(TRUE)]" + vbTab + "string TrusteeName;")
            objectWriter.WriteLine("};")
            objectWriter.WriteLine("// Ralrato - End Share Permissions")
            ' The completion line is logged only if every write, the flush and the close succeed.
            ' Any exception before then goes to the Catch, which logs a fixed message without the
            ' exception text.
            objectWriter.Flush()
            objectWriter.Close()
            AddLine("LocalAdminEdit complete.", enumLogType.Information)
        Catch ex As Exception
            AddLine("Error handler triggered in AddLocalAdminEdit.", enumLogType.Error)
        End Try


    End Sub

    ''' <summary>
    ''' Appends the ES_SQL08 class block to msPathToEdit. The guard string matches the start marker
    ''' written below.
    ''' </summary>
    Private Sub SQL2008MOFEdit()
        If CheckMOFforEdit("Ralrato - Start Ralrato SQL 2008") Then Exit Sub
        Dim objectWriter As New System.IO.StreamWriter(msPathToEdit, True)

        Try
            objectWriter.WriteLine("")
            objectWriter.WriteLine("// Ralrato - Start Ralrato SQL 2008")
            objectWriter.WriteLine("//----------------------------------------------------")
            objectWriter.WriteLine("#pragma deleteclass(""ES_SQL08"",NOFAIL) [dynamic, provider(""MS_VIEW_INSTANCE_PROVIDER""),")
            objectWriter.WriteLine("SMS_Report(TRUE), SMS_Group_Name(""ES_SQL08""), SMS_Class_ID(""Ralrato|ES_SQL08|1.0"")]")
            objectWriter.WriteLine("")
            objectWriter.WriteLine("Class ES_SQL08: SMS_Class_Template")
            objectWriter.WriteLine("{")
            objectWriter.WriteLine("[SMS_Report(TRUE)]   boolean IsReadOnly;")
            ' Four properties carry key: PropertyIndex, PropertyName, ServiceName and
            ' SqlServiceType. An instance is therefore identified by the combination of all four.
            objectWriter.WriteLine("[SMS_Report(TRUE),key] uint32 PropertyIndex;")
            objectWriter.WriteLine("[SMS_Report(TRUE),key] string PropertyName;")
            objectWriter.WriteLine("[SMS_Report(TRUE)]   uint32 PropertyNumValue;")
            objectWriter.WriteLine("[SMS_Report(TRUE)]   string PropertyStrValue;")
            objectWriter.WriteLine("[SMS_Report(TRUE)]   uint32 PropertyValueType;")
            objectWriter.WriteLine("[SMS_Report(TRUE),key] string ServiceName;")
            objectWriter.WriteLine("[SMS_Report(TRUE),key] uint32 SqlServiceType;")
            objectWriter.WriteLine("};")
            objectWriter.WriteLine("// Ralrato - End Ralrato SQL 2008")
            objectWriter.WriteLine("")
            objectWriter.Flush()
            objectWriter.Close()
            AddLine("SQL 2008 Edit complete.", enumLogType.Information)
        Catch ex As Exception
            AddLine("Error handler triggered in SQL 2008 Edit.", enumLogType.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Appends the ES_ComputerSystem view to msPathToEdit. The guard string is exactly the class
    ''' declaration line written below, casing included.
    ''' </summary>
    Private Sub EditCSMOF()
        If CheckMOFforEdit("Class ES_ComputerSystem") Then Exit Sub
        Dim objectWriter As New System.IO.StreamWriter(msPathToEdit, True)

        Try
            objectWriter.WriteLine("")
            objectWriter.WriteLine("//----------------------------------------------------")
            objectWriter.WriteLine("// Ralrato Computer System View")
            objectWriter.WriteLine("//----------------------------------------------------")
            objectWriter.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""ES Computer System""), SMS_Class_ID(""Ralrato|ES_COMPUTER_SYSTEM|1.0""),")
            ' VB does not treat backslash as an escape character, so every backslash in this
            ' literal is written to the file exactly as it appears in the source.
            objectWriter.WriteLine("Namespace (""\\\\\\\\.\\\\root\\\\cimv2"") ]")
            objectWriter.WriteLine("")

            objectWriter.WriteLine("Class ES_ComputerSystem: SMS_Class_Template")
            objectWriter.WriteLine("{")
            objectWriter.WriteLine("[SMS_Report (TRUE)]" + vbTab + "string" + vbTab + "ChassisBootupState;")
            objectWriter.WriteLine("[SMS_Report (TRUE)]" + vbTab + " boolean" + vbTab + "DaylightInEffect;")
            ' Name is the only property with the key qualifier in this class.
            objectWriter.WriteLine("[SMS_Report (TRUE),key]" + vbTab + "string" + vbTab + "Name;")
            objectWriter.WriteLine("[SMS_Report (TRUE)]" + vbTab + "string" + vbTab + "Domain;")
            objectWriter.WriteLine("[SMS_Report (TRUE)]" + vbTab + " uint16" + vbTab + "DomainRole;")
            objectWriter.WriteLine("[SMS_Report (TRUE)]" + vbTab + "uint16" + vbTab + "ThermalState;")
            objectWriter.WriteLine("[SMS_Report (TRUE)]" + vbTab + " string" + vbTab + "UserName;")
            objectWriter.WriteLine("[SMS_Report (TRUE)]" + vbTab + " uint16" + vbTab + "WakeUpType;")
            objectWriter.WriteLine("};")
            objectWriter.WriteLine("// Ralrato - End Ralrato Computer System View")
            objectWriter.WriteLine("")
            objectWriter.Flush()
            objectWriter.Close()
        Catch ex As Exception
            AddLine("Error handler triggered in CSMOFEdit.", enumLogType.Error)
        End Try

        ' Logged after End Try, so it appears even when the write failed. It does not appear when
        ' the guard returned early.
        AddLine("End CS MOF edit.", enumLogType.Information)

    End Sub

    ''' <summary>
    ''' Appends the ES_Shares class block to msPathToEdit. The guard string matches the class
    ''' declaration line written below.
    ''' </summary>
    Private Sub EditShareMOF()
        If CheckMOFforEdit("Class ES_Shares") Then Exit Sub
        Dim objectWriter As New System.IO.StreamWriter(msPathToEdit, True)
        Try
            ' The start line is logged only after the writer has opened the file, so a failure to
            ' open produces no start entry.
            AddLine("Starting Shares Edit", enumLogType.Information)
            objectWriter.WriteLine("")
            objectWriter.WriteLine("// Ralrato - Start Ralrato Shares ")
            objectWriter.WriteLine("//----------------------------------------------------")
            objectWriter.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""ES_Shares""), SMS_Class_ID(""Ralrato|ES_Shares|1.0"")]")
            objectWriter.WriteLine("")


            objectWriter.WriteLine("Class ES_Shares: SMS_Class_Template")
            objectWriter.WriteLine("{")
            ' Name is the only key, so two shares with the same name would map to the same
            ' instance.
            objectWriter.WriteLine("[SMS_Report(TRUE),key] String Name;")
            objectWriter.WriteLine("[SMS_Report(TRUE)]   String Caption;")
            objectWriter.WriteLine("[SMS_Report(TRUE)]   string Description;")
            objectWriter.WriteLine("[SMS_Report(TRUE)]   String Path;")
            objectWriter.WriteLine("[SMS_Report(TRUE)]   UInt32 Type;")
            objectWriter.WriteLine("};")
            objectWriter.WriteLine("// Ralrato - End Ralrato Shares")
            objectWriter.WriteLine("")

            objectWriter.Flush()
            objectWriter.Close()
            AddLine("Finished Shares Edit", enumLogType.Information)

        Catch ex As Exception
            AddLine("Error handler triggered in ShareMOFEdit.", enumLogType.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Unlike the other writers here, this sub has no Try. Exceptions from opening or writing the
    ''' file propagate to the caller; within this file that is WEIMOFEdit, whose Catch logs them.
    ''' </summary>
    Private Sub WEIMOFEdit2007()
        ' Logged before the guard, so the start line appears even when nothing gets written.
        AddLine("Start WEI MOF edit.", enumLogType.Information)
        If CheckMOFforEdit("class ES_WEI") Then Exit Sub
        Dim objectWriter As New System.IO.StreamWriter(msPathToEdit, True)
        objectWriter.WriteLine("")
        objectWriter.WriteLine("//----------------------------------------------------")
        objectWriter.WriteLine("// Ralrato Windows Experience Index View")
        objectWriter.WriteLine("//----------------------------------------------------")
        objectWriter.WriteLine("")
        objectWriter.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""ES Windows Experience Index""), SMS_Class_ID(""Ralrato|ES_WEI|1.0"")]")
        objectWriter.WriteLine("")
        objectWriter.WriteLine("class ES_WEI: SMS_Class_Template")
        objectWriter.WriteLine("{")
        ' TimeTaken is the only key property of this class.
        objectWriter.WriteLine("[SMS_Report(TRUE),key]" + vbTab + "string TimeTaken;")
        objectWriter.WriteLine("[SMS_Report(TRUE)]" + vbTab + "string WinSPRLevel;")
        objectWriter.WriteLine("[SMS_Report(TRUE)]" + vbTab + "uint32 WinSATAssessmentState;")
        objectWriter.WriteLine("[SMS_Report(TRUE)]" + vbTab + "string CPUScore;")
        objectWriter.WriteLine("[SMS_Report(TRUE)]" + vbTab + "string D3DScore;")
        objectWriter.WriteLine("[SMS_Report(TRUE)]" + vbTab + "string DiskScore;")
        objectWriter.WriteLine("[SMS_Report(True)]   string GraphicsScore;")
        objectWriter.WriteLine("[SMS_Report(TRUE)]" + vbTab + "string MemoryScore;")
        objectWriter.WriteLine("};")
        objectWriter.WriteLine("//End Windows Experience Index")
        objectWriter.Flush()
        objectWriter.Close()
        AddLine("Windows Experience Index MOF Edit complete.", enumLogType.Information)

    End Sub
    ''' <summary>
    ''' Adds the computer system view by editing Configuration.mof, then either appends to
    ''' sms_def.mof ("CM07") or calls WriteCSEdit.
    ''' </summary>
    Private Sub ComputerSystemMOFEdit()
        Try
            ' Reads the site's installation directory. The third argument supplies the default
            ' used when the value is missing.
            Dim sInstallDir As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\SMS\Setup", "Installation Directory", "")
            ' With an install directory of C:\SMS, msPath becomes
            ' C:\SMS\inboxes\clifiles.src\hinv\sms_def.mof.
            msPath = sInstallDir & "\inboxes\clifiles.src\hinv\sms_def.mof"
            ' In this branch the existence check on sms_def.mof runs before any work, so a missing
            ' file skips both the Configuration.mof and the sms_def.mof edits.
            If gsSCCMVer = "CM07" Then
                If My.Computer.FileSystem.FileExists(msPath) = False Then
                    AddLine("sms_def.mof could not be found", enumLogType.Error)
                    Exit Sub
                End If

                'Edit sms_def.mof
                msPathEdited = My.Computer.FileSystem.GetParentPath(msPath)
                msPath = msPathEdited & "\Configuration.mof"
                msPathToEdit = msPathEdited & "\ConfigurationBackup.mof"
                msPathEdited = msPathEdited & "\ConfigurationEdited.mof"
                ' The argument is the base name of the file msPathToEdit points at.
                BackupMOF("ConfigurationBackup")
                ' The writer runs between the backup and the rename, relying on the paths set just
                ' above.
                WriteCSConfigMOF()
                RenameMOF("Configuration")

                ' msPath now names Configuration.mof in the same hinv folder, so its parent is
                ' still that folder. The fields are then repointed at the sms_def.mof files.
                msPathEdited = My.Computer.FileSystem.GetParentPath(msPath)
                msPath = sInstallDir & "\inboxes\clifiles.src\hinv\sms_def.mof"
                msPathToEdit = msPathEdited & "\sms_defBackup.mof"
                msPathEdited = msPathEdited & "\sms_defEdited.mof"
                BackupMOF("sms_defBackup")
                ' EditCSMOF appends to the msPathToEdit set two lines earlier, the
                ' sms_defBackup.mof path.
                EditCSMOF()
                RenameMOF("sms_def")
            Else

                ' This branch has no existence check. It does the same Configuration.mof steps and
                ' then hands the remaining work to WriteCSEdit instead of editing sms_def.mof.
                msPathEdited = My.Computer.FileSystem.GetParentPath(msPath)
                msPath = msPathEdited & "\Configuration.mof"
                msPathToEdit = msPathEdited & "\ConfigurationBackup.mof"
                msPathEdited = msPathEdited & "\ConfigurationEdited.mof"
                BackupMOF("ConfigurationBackup")
                WriteCSConfigMOF()
                RenameMOF("Configuration")
                WriteCSEdit()
            End If
        Catch ex As Exception
            AddLine("Error handler triggered in EditSMSDefMOF: " & ex.Message, enumLogType.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Adds service inventory: Configuration.mof first for every version, then sms_def.mof or the
    ''' non-CM07 writers.
    ''' </summary>
    Private Sub ServiceMOFEdit()
        Try
            Dim sInstallDir As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\SMS\Setup", "Installation Directory", "")
            msPath = sInstallDir & "\inboxes\clifiles.src\hinv\configuration.mof"
            msPathEdited = My.Computer.FileSystem.GetParentPath(msPath)
            msPathToEdit = msPathEdited & "\ConfigurationBackup.mof"
            msPathEdited = msPathEdited & "\ConfigurationEdited.mof"
            BackupMOF("ConfigurationBackup")
            WriteServiceConfigMOF()
            RenameMOF("Configuration")

            'Edit sms_def.mof
            msPath = sInstallDir & "\inboxes\clifiles.src\hinv\sms_def.mof"
            ' This check runs after the Configuration.mof edit has already been renamed. A missing
            ' sms_def.mof therefore leaves that edit in place and only logs an error.
            If gsSCCMVer = "CM07" Then
                If My.Computer.FileSystem.FileExists(msPath) = False Then
                    AddLine("sms_def.mof could not be found", enumLogType.Error)
                    Exit Sub
                End If
                msPathEdited = My.Computer.FileSystem.GetParentPath(msPath)
                msPathToEdit = msPathEdited & "\sms_defBackup.mof"
                msPathEdited = msPathEdited & "\sms_defEdited.mof"
                BackupMOF("sms_defBackup")
                ' EditServiceMOF runs between the sms_def backup and rename, using the paths set
                ' just above.
                EditServiceMOF()
                RenameMOF("sms_def")

            Else
                ' For any gsSCCMVer other than "CM07", the sms_def edit is replaced by these two
                ' calls.
                WriteServiceMOFToFiles()
                SetSynonymPermissions("Services")
            End If


        Catch ex As Exception
            AddLine("Error handler triggered in ShareMOFEdit: " & ex.Message, enumLogType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' No Try here, so exceptions from the registry read or the helpers propagate to the caller.
    ''' </summary>
    Private Sub AddBaselineMOFEdit()
        Dim sInstallDir As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\SMS\Setup", "Installation Directory", "")
        msPath = sInstallDir & "\inboxes\clifiles.src\hinv\sms_def.mof"
        ' Only the "CM07" branch checks that sms_def.mof exists. Configuration.mof is not touched
        ' by this sub in either branch.
        If gsSCCMVer = "CM07" Then
            If My.Computer.FileSystem.FileExists(msPath) = False Then
                AddLine("sms_def.mof could not be found", enumLogType.Error)
                Exit Sub
            End If
            msPathEdited = My.Computer.FileSystem.GetParentPath(msPath)
            msPathToEdit = msPathEdited & "\sms_defBackup.mof"
            msPathEdited = msPathEdited & "\sms_defEdited.mof"
            BackupMOF("sms_defBackup")
            EditMOFBaseline()
            RenameMOF("sms_def")
        Else
            ' Non-CM07 installs skip the backup and rename steps and call this writer alone.
            WriteBaselineMOFToFile()
        End If

    End Sub

    ''' <summary>
    ''' Ignores gsSCCMVer and always follows the sms_def.mof backup, edit and rename path, stopping
    ''' early if the file is missing.
    ''' </summary>
    Private Sub AddSQL2005MOFEdit()
        Try
            Dim sInstallDir As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\SMS\Setup", "Installation Directory", "")
            msPath = sInstallDir & "\inboxes\clifiles.src\hinv\sms_def.mof"
            If My.Computer.FileSystem.FileExists(msPath) = False Then
                AddLine("sms_def.mof could not be found", enumLogType.Error)
                Exit Sub
            End If
            msPathEdited = My.Computer.FileSystem.GetParentPath(msPath)
            msPathToEdit = msPathEdited & "\sms_defBackup.mof"
            msPathEdited = msPathEdited & "\sms_defEdited.mof"
            BackupMOF("sms_defBackup")
            ' SQL2005Edit runs between BackupMOF and RenameMOF, so the fields set above must not
            ' change before it.
            SQL2005Edit()
            RenameMOF("sms_def")
            ' Logged only if the whole sequence ran without an exception.
            AddLine("Completed SQL 2005 MOF Edit", enumLogType.Information)
        Catch ex As Exception
            AddLine("Error handler triggered in AddSQL2005MOFEdit.", enumLogType.Error)
        End Try

    End Sub

    ''' <summary>
    ''' No Try in this sub, so exceptions reach the caller. Both branches first replace the SQL 2008
    ''' Configuration.mof content.
    ''' </summary>
    Private Sub AddSQL2008MOFEdit()
        Dim sInstallDir As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\SMS\Setup", "Installation Directory", "")
        msPath = sInstallDir & "\inboxes\clifiles.src\hinv\sms_def.mof"
        If gsSCCMVer = "CM07" Then
            If My.Computer.FileSystem.FileExists(msPath) = False Then
                AddLine("sms_def.mof could not be found", enumLogType.Error)
                Exit Sub
            End If
            'Replace SQL2008 extension with Ralrato version
            msPathEdited = My.Computer.FileSystem.GetParentPath(msPath)
            ' Configuration.mof is processed before sms_def.mof, but the sms_def.mof existence
            ' check above still gates both.
            msPath = msPathEdited & "\Configuration.mof"
            msPathToEdit = msPathEdited & "\ConfigurationBackup.mof"
            msPathEdited = msPathEdited & "\ConfigurationEdited.mof"
            BackupMOF("ConfigurationBackup")
            WriteSQL2008ConfigMof()
            RenameMOF("Configuration")

            ' The parent of the Configuration.mof path is the same hinv folder, so the sms_def
            ' paths land beside it.
            msPathEdited = My.Computer.FileSystem.GetParentPath(msPath)
            msPathToEdit = msPathEdited & "\sms_defBackup.mof"
            msPathEdited = msPathEdited & "\sms_defEdited.mof"
            BackupMOF("sms_defBackup")
            ' SQL2008MOFEdit's guard prevents its block from being appended a second time when its
            ' start marker is found.
            SQL2008MOFEdit()
            RenameMOF("sms_def")
        Else
            'Replace SQL2008 extension with Ralrato version
            msPathEdited = My.Computer.FileSystem.GetParentPath(msPath)
            ' Same Configuration.mof sequence as the "CM07" branch, followed by
            ' WriteSQL2008MOFEdit instead of the sms_def steps.
            msPath = msPathEdited & "\Configuration.mof"
            msPathToEdit = msPathEdited & "\ConfigurationBackup.mof"
            msPathEdited = msPathEdited & "\ConfigurationEdited.mof"
            BackupMOF("ConfigurationBackup")
            WriteSQL2008ConfigMof()
            RenameMOF("Configuration")
            WriteSQL2008MOFEdit()
        End If
    End Sub
    ''' <summary>
    ''' The only Public sub in this file. It batches several Configuration.mof edits and several
    ''' sms_def.mof edits.
    ''' </summary>
    Public Sub EditMOFForPelvatra()
        'Used solely for Pelvatra's seperation of Ralrato reports from their own.
        Try
            Dim sInstallDir As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\SMS\Setup", "Installation Directory", "")
            msPath = sInstallDir & "\inboxes\clifiles.src\hinv\configuration.mof"
            msPathEdited = My.Computer.FileSystem.GetParentPath(msPath)
            msPathToEdit = msPathEdited & "\ConfigurationBackup.mof"
            msPathEdited = msPathEdited & "\ConfigurationEdited.mof"
            BackupMOF("ConfigurationBackup")
            ' These four edits run between one BackupMOF and one RenameMOF call, in this order.
            AddInProxyEditToConfig()
            PackageConfigMOFEdit()
            BDDConfigMOFEdit()
            ShareConfigMOFEdit()
            RenameMOF("Configuration")


            'Edit sms_def.mof

            msPath = sInstallDir & "\inboxes\clifiles.src\hinv\sms_def.mof"

            If gsSCCMVer = "CM07" Then
                If My.Computer.FileSystem.FileExists(msPath) = False Then
                    AddLine("sms_def.mof could not be found", enumLogType.Error)
                    Exit Sub
                End If
                msPathEdited = My.Computer.FileSystem.GetParentPath(msPath)
                msPathToEdit = msPathEdited & "\sms_defBackup.mof"
                msPathEdited = msPathEdited & "\sms_defEdited.mof"
                BackupMOF("sms_defBackup")
                ' Four sms_def writers run before a single rename. AddLocalAdminEdit, shown above,
                ' appends its two blocks to msPathToEdit and skips them when its guard matches.
                EditShare()
                AddLocalAdminEdit()
                AddProxyMOFEdit()
                AddSQLMOFEdits()
                RenameMOF("sms_def")
            Else
                ' Non-CM07 installs replace the whole sms_def batch with these two calls.
                WritePELVATRAMOFToFiles()
                SetSynonymPermissions("Pelvatra")
            End If

        Catch ex As Exception
            AddLine("Error handler triggered in EditMOF: " & ex.Message, enumLogType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the SQL 2005, 2008, 2012 and 2014 edits together, first to Configuration.mof, then
    ''' to sms_def.mof or the non-CM07 writers.
    ''' </summary>
    Private Sub SQLMOFEdits()
        Try
            Dim sInstallDir As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\SMS\Setup", "Installation Directory", "")
            msPath = sInstallDir & "\inboxes\clifiles.src\hinv\configuration.mof"
            msPathEdited = My.Computer.FileSystem.GetParentPath(msPath)
            msPathToEdit = msPathEdited & "\ConfigurationBackup.mof"
            msPathEdited = msPathEdited & "\ConfigurationEdited.mof"
            BackupMOF("ConfigurationBackup")
            ' All four version edits run between the same backup and rename, in ascending version
            ' order.
            SQL2005ConfigMOFEdits()
            WriteSQL2008ConfigMof()
            SQL2012ConfigMOFEdits()
            SQL2014ConfigMOFEdits()

            RenameMOF("Configuration")

            'Edit sms_def.mof

            msPath = sInstallDir & "\inboxes\clifiles.src\hinv\sms_def.mof"

            If gsSCCMVer = "CM07" Then
                If My.Computer.FileSystem.FileExists(msPath) = False Then
                    AddLine("sms_def.mof could not be found", enumLogType.Error)
                    Exit Sub
                End If
                msPathEdited = My.Computer.FileSystem.GetParentPath(msPath)
                msPathToEdit = msPathEdited & "\sms_defBackup.mof"
                msPathEdited = msPathEdited & "\sms_defEdited.mof"
                BackupMOF("sms_defBackup")
                ' One call covers the sms_def.mof side in the "CM07" branch.
                AddSQLMOFEdits()
                RenameMOF("sms_def")
            Else
                ' The non-CM07 writers follow the same version order as the Configuration.mof
                ' edits.
                WriteSQL2005MOFEdit()
                WriteSQL2008MOFEdit()
                WriteSQL2012MOFEdit()
                WriteSQL2014MOFEdit()
                SetSynonymPermissions("SQL")
            End If
        Catch ex As Exception
            AddLine("Error handler triggered in EditMOF: " & ex.Message, enumLogType.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Adds printer inventory: Configuration.mof first, then sms_def.mof or WritePrinterEdit.
    ''' </summary>
    Private Sub AddPrinterMOFEdit()
        Try
            Dim sInstallDir As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\SMS\Setup", "Installation Directory", "")
            msPath = sInstallDir & "\inboxes\clifiles.src\hinv\configuration.mof"
            msPathEdited = My.Computer.FileSystem.GetParentPath(msPath)
            msPathToEdit = msPathEdited & "\ConfigurationBackup.mof"
            msPathEdited = msPathEdited & "\ConfigurationEdited.mof"
            BackupMOF("ConfigurationBackup")
            ' Runs between the Configuration backup and rename set up just above.
            PrinterConfigMOFEdit()
            RenameMOF("Configuration")

            'Edit sms_def.mof
            msPath = sInstallDir & "\inboxes\clifiles.src\hinv\sms_def.mof"

            ' Checked only after Configuration.mof has been renamed, so a missing sms_def.mof
            ' leaves that edit applied.
            If gsSCCMVer = "CM07" Then
                If My.Computer.FileSystem.FileExists(msPath) = False Then
                    AddLine("sms_def.mof could not be found", enumLogType.Error)
                    Exit Sub
                End If
                msPathEdited = My.Computer.FileSystem.GetParentPath(msPath)
                msPathToEdit = msPathEdited & "\sms_defBackup.mof"
                msPathEdited = msPathEdited & "\sms_defEdited.mof"
                BackupMOF("sms_defBackup")
                ' PrinterMOFEdit runs with msPathToEdit pointing at sms_defBackup.mof.
                PrinterMOFEdit()
                RenameMOF("sms_def")
            Else
                ' Non-CM07 installs use this writer plus SetSynonymPermissions instead of the
                ' sms_def steps.
                WritePrinterEdit()
                SetSynonymPermissions("Printer")
            End If


        Catch ex As Exception
            AddLine("Error handler triggered in AddPrinterMOFEdit: " & ex.Message, enumLogType.Error)

        End Try
    End Sub

    ''' <summary>
    ''' Adds share inventory, following the same Configuration.mof and then sms_def.mof sequence as
    ''' the other subs here.
    ''' </summary>
    Private Sub ShareMOFEdit()
        Try
            Dim sInstallDir As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\SMS\Setup", "Installation Directory", "")
            msPath = sInstallDir & "\inboxes\clifiles.src\hinv\configuration.mof"
            msPathEdited = My.Computer.FileSystem.GetParentPath(msPath)
            msPathToEdit = msPathEdited & "\ConfigurationBackup.mof"
            msPathEdited = msPathEdited & "\ConfigurationEdited.mof"
            BackupMOF("ConfigurationBackup")
            ' Runs between the Configuration backup and rename.
            ShareConfigMOFEdit()
            RenameMOF("Configuration")

            'Edit sms_def.mof
            msPath = sInstallDir & "\inboxes\clifiles.src\hinv\sms_def.mof"
            If gsSCCMVer = "CM07" Then
                If My.Computer.FileSystem.FileExists(msPath) = False Then
                    AddLine("sms_def.mof could not be found", enumLogType.Error)
                    Exit Sub
                End If


                msPathEdited = My.Computer.FileSystem.GetParentPath(msPath)
                msPathToEdit = msPathEdited & "\sms_defBackup.mof"
                msPathEdited = msPathEdited & "\sms_defEdited.mof"
                BackupMOF("sms_defBackup")
                EditShareMOF()
                RenameMOF("sms_def")
            Else
                ' Non-CM07 installs skip the sms_def backup and rename.
                WriteShareMOFEdit()
                SetSynonymPermissions("Shares")
            End If


        Catch ex As Exception
            AddLine("Error handler triggered in ShareMOFEdit: " & ex.Message, enumLogType.Error)

        End Try
    End Sub

    ''' <summary>
    ''' Adds Windows Experience Index inventory using the same two-file sequence.
    ''' </summary>
    Private Sub WEIMOFEdit()
        Try
            Dim sInstallDir As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\SMS\Setup", "Installation Directory", "")
            msPath = sInstallDir & "\inboxes\clifiles.src\hinv\configuration.mof"
            msPathEdited = My.Computer.FileSystem.GetParentPath(msPath)
            msPathToEdit = msPathEdited & "\ConfigurationBackup.mof"
            msPathEdited = msPathEdited & "\ConfigurationEdited.mof"
            BackupMOF("ConfigurationBackup")
            ' Runs between the Configuration backup and rename set up just above.
            WEIConfigMOFEdit()
            RenameMOF("Configuration")

            'Edit sms_def.mof
            msPath = sInstallDir & "\inboxes\clifiles.src\hinv\sms_def.mof"
            If gsSCCMVer = "CM07" Then
                If My.Computer.FileSystem.FileExists(msPath) = False Then
                    AddLine("sms_def.mof could not be found", enumLogType.Error)
                    Exit Sub
                End If
                msPathEdited = My.Computer.FileSystem.GetParentPath(msPath)
                msPathToEdit = msPathEdited & "\sms_defBackup.mof"
                msPathEdited = msPathEdited & "\sms_defEdited.mof"
                BackupMOF("sms_defBackup")
                ' WEIMOFEdit2007 has no Try of its own, so an error while it writes is logged by
                ' this sub's Catch and RenameMOF is skipped.
                WEIMOFEdit2007()
                RenameMOF("sms_def")
            Else
                ' Non-CM07 installs use this writer and SetSynonymPermissions instead.
                Write2012WEIEdit()
                SetSynonymPermissions("WEI")
            End If


        Catch ex As Exception
            AddLine("Error handler triggered in ShareMOFEdit: " & ex.Message, enumLogType.Error)

        End Try

    End Sub

    ''' <summary>
    ''' Imports one MOF file into the site through the ImportInventoryReport method of the WMI class
    ''' SMS_InventoryReport.
    ''' </summary>
    Private Sub UploadMOFEdit(ByVal sFile As String)
        Try
            AddLine("Uploading MOF file: " & sFile, enumLogType.Information)
            ' Reads the whole file into one string, which is sent as the MofBuffer parameter
            ' below.
            Dim sMOFContents As String = My.Computer.FileSystem.ReadAllText(sFile)

            ' msSiteCode is substituted into the format placeholder of msWMIScope to build the WMI
            ' namespace path.
            Dim sWMIPath As String = String.Format(msWMIScope, msSiteCode)
            Dim objMOFizer As New Management.ManagementClass(sWMIPath, "SMS_InventoryReport", Nothing)
            ' GetMethodParameters returns the method's in-parameters object, which is filled in
            ' before the call.
            Dim pMOFizer As Management.ManagementBaseObject = objMOFizer.GetMethodParameters("ImportInventoryReport")
            ' The same fixed report ID is sent for every file.
            pMOFizer("InventoryReportID") = "{00000000-0000-0000-0000-000000000001}"
            pMOFizer("ImportType") = BOTHCLASSANDREPORT
            pMOFizer("MofBuffer") = sMOFContents
            ' InvokeMethod returns the out-parameters, and StatusCode is read from them. A nonzero
            ' code is logged as an error but does not throw.
            Dim dRes As UInteger = objMOFizer.InvokeMethod("ImportInventoryReport", pMOFizer, Nothing).Item("StatusCode")
            If dRes = 0 Then
                AddLine(sFile & " MOF File was imported", enumLogType.Information)
            Else
                AddLine(sFile & " MOF file was not imported.", enumLogType.Error)
            End If
        Catch ex As Exception
            ' Exceptions are logged as a warning with their message, unlike a nonzero status code,
            ' which is logged as an error.
            AddLine("Error in Importing: " & sFile & ". " & ex.Message, enumLogType.Warning)
        End Try
    End Sub

End Module

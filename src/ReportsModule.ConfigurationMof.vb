Partial Module ReportsModule

#Region "ES_DotNETFrameworks"
    ''' <summary>
    ''' Defines the ES_DotNETFrameworks class and one instance per framework version. In each
    ''' instance Version is fixed text, while Installed, ServicePack, BuildNumber and Release are
    ''' read from registry values by RegPropProv when the instance is queried. Nothing is appended
    ''' when CheckMOFforEdit returns True.
    ''' </summary>
    Private Sub WriteNETConfigMOF()
        Dim sw As IO.StreamWriter
        ' Keep this marker identical to the class line written below; the marker and the block are
        ' paired only by this text.
        If CheckMOFforEdit("class ES_DotNETFrameworks") = False Then
            ' The True argument opens the file in append mode and creates it if missing. An
            ' exception while opening is thrown outside the Try, so it reaches the caller instead
            ' of being logged.
            sw = New IO.StreamWriter(msPathToEdit, True)
            Try
                sw.WriteLine("")
                sw.WriteLine("//----------------------------------------------------")
                sw.WriteLine("// Ralrato .NET Versions")
                sw.WriteLine("//----------------------------------------------------")
                sw.WriteLine("// Based on the following")
                sw.WriteLine("// For V1-4: http://social.technet.microsoft.com/wiki/contents/articles/15601.how-to-determine-the-net-framework-installed-versions.aspx")
                sw.WriteLine("// For v4-4.61: https://msdn.microsoft.com/en-us/library/hh925568(v=vs.110).aspx")
                sw.WriteLine("")
                sw.WriteLine("#pragma namespace(""\\\\.\\root\\cimv2"")")
                ' DYNPROPS marks the class and its instances as carrying dynamic properties, which
                ' the per-property Dynamic and Provider("RegPropProv") qualifiers in the instances
                ' rely on.
                sw.WriteLine("[DYNPROPS]")
                sw.WriteLine("class ES_DotNETFrameworks")
                sw.WriteLine("")
                ' Version is the only key and defaults to an empty string, so every instance below
                ' must set its own Version or two instances would share one key. Release is
                ' declared for all instances, but only the 4.0 instance maps it.
                sw.WriteLine("  { [key] string Version=""""; boolean Installed;string ServicePack;string BuildNumber;uint32 Release;};")
                sw.WriteLine("")

                '.NET v1
                sw.WriteLine("[DYNPROPS] ")
                ' The 1.0 instance reads only BuildNumber, from the Version value of an Active
                ' Setup component key, and leaves Installed and ServicePack unset. The instance
                ' text spans two WriteLine calls because the MOF compiler ignores line breaks.
                sw.WriteLine("instance of ES_DotNETFrameworks")

                sw.WriteLine("{ Version=""1.0"";")

                sw.WriteLine("[PropertyContext(""local|HKEY_LOCAL_MACHINE\\Software\\Microsoft\\Active Setup\\Installed Components\\{78705f0d-e8db-4b2d-8193-982bdda15ecd}|Version""),Dynamic,Provider(""RegPropProv"")] BuildNumber;};")

                sw.WriteLine("")

                '.NET v1 MCE
                sw.WriteLine("[DYNPROPS]")
                sw.WriteLine("instance of ES_DotNETFrameworks")

                ' Same shape as 1.0, but joined with & into one output line; only the line breaks
                ' differ from the two-call form above.
                sw.WriteLine("{ Version=""1.0 MCE"";" &
                             "[PropertyContext(""local|HKEY_LOCAL_MACHINE\\Software\\Microsoft\\Active Setup\\Installed Components\\{FDC11A6F-17D1-48f9-9EA3-9051954BAA24}|Version""),Dynamic,Provider(""RegPropProv"")] BuildNumber;};")

                sw.WriteLine("")

                '.NET v1.1
                sw.WriteLine("[DYNPROPS]")
                sw.WriteLine("instance of ES_DotNETFrameworks")
                ' 1.1 hardcodes BuildNumber as the static string "1.1.4322" and reads Install and
                ' SP from the v1.1.4322 setup key into Installed and ServicePack.
                sw.WriteLine("{ Version=""1.1"";BuildNumber=""1.1.4322"";[PropertyContext(""local|HKEY_LOCAL_MACHINE\\SOFTWARE\\Microsoft\\NET Framework Setup\\NDP\\v1.1.4322|Install""),Dynamic,Provider(""RegPropProv"")] Installed;[PropertyContext(""local|HKEY_LOCAL_MACHINE\\SOFTWARE\\Microsoft\\NET Framework Setup\\NDP\\v1.1.4322|SP""),Dynamic,Provider(""RegPropProv"")] ServicePack;};")
                sw.WriteLine("")

                '.NET v2
                sw.WriteLine("[DYNPROPS]")
                sw.WriteLine("instance of ES_DotNETFrameworks")
                ' The 2.0, 3.0 and 3.5 instances each read Install, SP and Version from their own
                ' NDP subkey. For example, Version "2.0" reads ...\NDP\v2.0.50727|Version into
                ' BuildNumber, because the text after the last pipe is the registry value name.
                sw.WriteLine("{ Version=""2.0"";[PropertyContext(""local|HKEY_LOCAL_MACHINE\\SOFTWARE\\Microsoft\\NET Framework Setup\\NDP\\v2.0.50727|Install""),Dynamic,Provider(""RegPropProv"")] Installed;[PropertyContext(""local|HKEY_LOCAL_MACHINE\\SOFTWARE\\Microsoft\\NET Framework Setup\\NDP\\v2.0.50727|SP""),Dynamic,Provider(""RegPropProv"")] ServicePack;[PropertyContext(""local|HKEY_LOCAL_MACHINE\\SOFTWARE\\Microsoft\\NET Framework Setup\\NDP\\v2.0.50727|Version""),Dynamic,Provider(""RegPropProv"")] BuildNumber;};")
                sw.WriteLine("")

                '.NET v3
                sw.WriteLine("[DYNPROPS]")
                sw.WriteLine("instance of ES_DotNETFrameworks")
                sw.WriteLine("{ Version=""3.0"";[PropertyContext(""local|HKEY_LOCAL_MACHINE\\SOFTWARE\\Microsoft\\NET Framework Setup\\NDP\\v3.0|Install""),Dynamic,Provider(""RegPropProv"")] Installed;[PropertyContext(""local|HKEY_LOCAL_MACHINE\\SOFTWARE\\Microsoft\\NET Framework Setup\\NDP\\v3.0|SP""),Dynamic,Provider(""RegPropProv"")] ServicePack;[PropertyContext(""local|HKEY_LOCAL_MACHINE\\SOFTWARE\\Microsoft\\NET Framework Setup\\NDP\\v3.0|Version""),Dynamic,Provider(""RegPropProv"")] BuildNumber;};")
                sw.WriteLine("")

                '.NET v3.5
                sw.WriteLine("[DYNPROPS]")
                sw.WriteLine("instance of ES_DotNETFrameworks")
                sw.WriteLine("{ Version=""3.5"";[PropertyContext(""local|HKEY_LOCAL_MACHINE\\SOFTWARE\\Microsoft\\NET Framework Setup\\NDP\\v3.5|Install""),Dynamic,Provider(""RegPropProv"")] Installed;[PropertyContext(""local|HKEY_LOCAL_MACHINE\\SOFTWARE\\Microsoft\\NET Framework Setup\\NDP\\v3.5|SP""),Dynamic,Provider(""RegPropProv"")] ServicePack;[PropertyContext(""local|HKEY_LOCAL_MACHINE\\SOFTWARE\\Microsoft\\NET Framework Setup\\NDP\\v3.5|Version""),Dynamic,Provider(""RegPropProv"")] BuildNumber;};")
                sw.WriteLine("")

                '.NET v4.0
                sw.WriteLine("[DYNPROPS]")
                sw.WriteLine("instance of ES_DotNETFrameworks")

                ' 4.0 reads from the Client subkey under v4 and is the only instance that maps the
                ' Release value into Release.
                sw.WriteLine("{ Version=""4.0"";[PropertyContext(""local|HKEY_LOCAL_MACHINE\\SOFTWARE\\Microsoft\\NET Framework Setup\\NDP\\v4\\Client|Install""),Dynamic,Provider(""RegPropProv"")] Installed;[PropertyContext(""local|HKEY_LOCAL_MACHINE\\SOFTWARE\\Microsoft\\NET Framework Setup\\NDP\\v4\\Client|SP""),Dynamic,Provider(""RegPropProv"")] ServicePack;[PropertyContext(""local|HKEY_LOCAL_MACHINE\\SOFTWARE\\Microsoft\\NET Framework Setup\\NDP\\v4\\Client|Version""),Dynamic,Provider(""RegPropProv"")] BuildNumber;[PropertyContext(""local|HKEY_LOCAL_MACHINE\\SOFTWARE\\Microsoft\\NET Framework Setup\\NDP\\v4\\Client|Release""),Dynamic,Provider(""RegPropProv"")] Release;};")
                sw.WriteLine("")
                sw.WriteLine("")


                ' Closing releases the file so the next subroutine can open its own append writer
                ' on the same path. The success line is logged only after every line of the block
                ' has been written.
                sw.Flush()
                sw.Close()
                AddLine("Config .NET Edit complete.", enumLogType.Information)

            Catch ex As Exception
                ' Any exception from the writes lands here and is only logged as a warning. The
                ' message omits the exception text, and the caller sees no failure.
                AddLine("Error handler triggered in NETConfigMOFEdit.", enumLogType.Warning)
            End Try
        End If

    End Sub
#End Region

#Region "ES_OS"
    ''' <summary>
    ''' Defines ES_OS as a union view over four Win32_OperatingSystem properties, keyed by Name.
    ''' EditOSConfigMOF writes the same block under the same marker.
    ''' </summary>
    Private Sub OSConfigMOFEdit()
        Dim sw As IO.StreamWriter
        If CheckMOFforEdit("class ES_OS") = False Then
            sw = New IO.StreamWriter(msPathToEdit, True)
            Try
                sw.WriteLine("")
                sw.WriteLine("//----------------------------------------------------")
                sw.WriteLine("// Ralrato Operating System View")
                sw.WriteLine("//----------------------------------------------------")
                ' The view provider runs the ViewSources query in the ViewSpaces namespace and
                ' exposes each returned row as an ES_OS instance. Each property below must name a
                ' column of that query through PropertySources.
                sw.WriteLine("[Union, ViewSources{""Select InstallDate,LastBootUpTime,Name,RegisteredUser from Win32_OperatingSystem""},ViewSpaces{""\\\\.\\root\\Cimv2""},dynamic,Provider(""MS_VIEW_INSTANCE_PROVIDER"")]")
                sw.WriteLine("")
                sw.WriteLine("class ES_OS")
                sw.WriteLine("")
                sw.WriteLine("{")
                ' vbTab and the spaces inside the brackets only align the text; the MOF compiler
                ' ignores them.
                sw.WriteLine("    [PropertySources{""InstallDate""}   ]  datetime" & vbTab & "InstallDate; ")
                sw.WriteLine("    [PropertySources{""LastBootUpTime""} ] datetime" & vbTab & "LastBootUpTime;")
                ' Name carries the Key qualifier, so ES_OS instances are addressed by the
                ' operating system's Name just as the source rows are.
                sw.WriteLine("    [PropertySources{""Name""}, Key" & vbTab & "] string" & vbTab & "Name;")
                sw.WriteLine("    [PropertySources{""RegisteredUser""}  ] string" & vbTab & "RegisteredUser;")
                sw.WriteLine("};")
                sw.WriteLine("")
                sw.Flush()
                sw.Close()
                AddLine("Config OS Edit complete.", enumLogType.Information)


            Catch ex As Exception
                AddLine("Error handler triggered in OSConfigMOFEdit.", enumLogType.Warning)
            End Try
        End If

    End Sub
#End Region

#Region "ES_ComputerSystem"
    ''' <summary>
    ''' Defines ES_ComputerSystem as a union view over eight Win32_ComputerSystem properties, keyed
    ''' by Name. It is written only when CheckMOFforEdit returns False for its class line.
    ''' </summary>
    Private Sub WriteCSConfigMOF()
        Dim sw As IO.StreamWriter
        If CheckMOFforEdit("class ES_ComputerSystem") = False Then
            sw = New IO.StreamWriter(msPathToEdit, True)
            Try
                sw.WriteLine("")
                sw.WriteLine("//----------------------------------------------------")
                sw.WriteLine("// Ralrato Computer System View")
                sw.WriteLine("//----------------------------------------------------")
                sw.WriteLine("[Union, ViewSources{""Select ChassisBootupState, DaylightInEffect, Domain, DomainRole, Name, ThermalState, UserName, WakeUpType from Win32_ComputerSystem""},ViewSpaces{""\\\\.\\root\\Cimv2""},dynamic,Provider(""MS_VIEW_INSTANCE_PROVIDER"")]")
                sw.WriteLine("")
                sw.WriteLine("class ES_ComputerSystem")
                sw.WriteLine("")
                sw.WriteLine("{")
                ' The source types are kept (uint16 for the state, role and wake-up codes, boolean
                ' for DaylightInEffect), so the view passes the raw numeric codes through
                ' untranslated.
                sw.WriteLine("    [PropertySources{""ChassisBootupState""}        ]  uint16" & vbTab & "ChassisBootupState; ")
                sw.WriteLine("    [PropertySources{""DaylightInEffect""}        ]  boolean" & vbTab & "DaylightInEffect; ")
                sw.WriteLine("    [PropertySources{""Domain""} ] string" & vbTab & "Domain;")
                sw.WriteLine("    [PropertySources{""DomainRole""} ] uint16" & vbTab & "DomainRole;")
                sw.WriteLine("    [PropertySources{""Name""}, Key" & vbTab & "] string" & vbTab & "Name;")
                sw.WriteLine("    [PropertySources{""ThermalState""}  ] uint16" & vbTab & "ThermalState;")
                sw.WriteLine("    [PropertySources{""UserName""} ] string" & vbTab & "UserName;")
                sw.WriteLine("    [PropertySources{""WakeUpType""} ] uint16" & vbTab & "WakeUpType;")
                sw.WriteLine("};")
                sw.WriteLine("")
                sw.Flush()
                sw.Close()
                AddLine("Config CS Edit complete.", enumLogType.Information)

            Catch ex As Exception
                AddLine("Error handler triggered in CSConfigMOFEdit.", enumLogType.Warning)
            End Try
        End If

    End Sub
#End Region

#Region "ES_Services"
    ''' <summary>
    ''' Defines ES_Services as a union view over Win32_Service, with one instance per service keyed
    ''' by Name.
    ''' </summary>
    Private Sub WriteServiceConfigMOF()
        Dim sw As IO.StreamWriter
        If CheckMOFforEdit("class ES_Services") = False Then
            sw = New IO.StreamWriter(msPathToEdit, True)
            Try
                sw.WriteLine("")
                sw.WriteLine("//----------------------------------------------------")
                sw.WriteLine("// Ralrato Services View")
                sw.WriteLine("//----------------------------------------------------")
                sw.WriteLine("[Union, ViewSources{""Select DisplayName, Name, ServiceType, StartMode, StartName, State, Status from Win32_Service""},ViewSpaces{""\\\\.\\root\\Cimv2""},dynamic,Provider(""MS_VIEW_INSTANCE_PROVIDER"")]")
                sw.WriteLine("")
                sw.WriteLine("class ES_Services")
                sw.WriteLine("")
                sw.WriteLine("{")
                ' The properties are declared in a different order than the ViewSources query
                ' lists them; PropertySources pairs each one with its source column by name, so
                ' the order does not matter.
                sw.WriteLine("    [PropertySources{""DisplayName""}   ]  string" & vbTab & "DisplayName; ")
                sw.WriteLine("    [PropertySources{""ServiceType""} ] string" & vbTab & "ServiceType;")
                sw.WriteLine("    [PropertySources{""StartMode""} ]string" & vbTab & "StartMode;")
                sw.WriteLine("    [PropertySources{""Name""}, Key" & vbTab & "] string" & vbTab & "Name;")
                sw.WriteLine("    [PropertySources{""StartName""}  ] string" & vbTab & "StartName;")
                sw.WriteLine("    [PropertySources{""State""} ] string" & vbTab & "State;")
                sw.WriteLine("    [PropertySources{""Status""} ] string" & vbTab & "Status;")
                sw.WriteLine("};")
                sw.WriteLine("")
                sw.Flush()
                sw.Close()
                AddLine("Config Services Edit complete.", enumLogType.Information)

            Catch ex As Exception
                AddLine("Error handler triggered in ServicesConfigMOFEdit.", enumLogType.Warning)
            End Try
        End If

    End Sub
#End Region

#Region "ES08_SQL"
    ''' <summary>
    ''' Defines ES_SQL08 as a union view over sqlServiceAdvancedProperty in the computermanagement10
    ''' namespace. It uses the same properties and keys that AppendSQLConfigView writes for the
    ''' other versions.
    ''' </summary>
    Private Sub WriteSQL2008ConfigMof()

        Dim sw As IO.StreamWriter
        ' As in the other writers, the file is opened before the Try, so a failure to open it
        ' propagates to the caller.
        sw = New IO.StreamWriter(msPathToEdit, True)
        Try
            sw.WriteLine("")
            sw.WriteLine("//----------------------------------------------------")
            sw.WriteLine("// SQL 2008 (and possibly higher) Properties")
            sw.WriteLine("//----------------------------------------------------")
            ' The source namespace is root\microsoft\sqlserver\computermanagement10, written with
            ' doubled backslashes for the MOF string.
            sw.WriteLine("[Union, ViewSources{""select IsReadOnly,PropertyIndex,PropertyName,PropertyNumValue,PropertyStrValue,PropertyValueType,ServiceName,SqlServiceType from sqlServiceAdvancedProperty""},ViewSpaces{""\\\\.\\root\\microsoft\\sqlserver\\computermanagement10""},dynamic,Provider(""MS_VIEW_INSTANCE_PROVIDER"")]")
            sw.WriteLine("")
            sw.WriteLine("class ES_SQL08")
            sw.WriteLine("")
            sw.WriteLine("{")
            sw.WriteLine("    [PropertySources{""IsReadOnly""}        ] boolean IsReadOnly; ")
            ' Four properties carry key: PropertyIndex, PropertyName, ServiceName and
            ' SqlServiceType. An instance is therefore identified by the combination, one per
            ' advanced property of each SQL service.
            sw.WriteLine("    [PropertySources{""PropertyIndex""},key ] uint32 PropertyIndex;")
            sw.WriteLine("    [PropertySources{""PropertyName""},key  ] string PropertyName;")
            sw.WriteLine("    [PropertySources{""PropertyNumValue""}  ] uint32 PropertyNumValue;")
            sw.WriteLine("    [PropertySources{""PropertyStrValue""}  ] string PropertyStrValue;")
            sw.WriteLine("    [PropertySources{""PropertyValueType""} ] uint32 PropertyValueType;")
            sw.WriteLine("    [PropertySources{""ServiceName""},key ] string ServiceName;")
            sw.WriteLine("    [PropertySources{""SqlServiceType""},key ] uint32 SqlServiceType;")
            sw.WriteLine("};")
            sw.WriteLine("")
            sw.Flush()
            sw.Close()
            AddLine("Config SQL Edit complete.", enumLogType.Information)
        Catch ex As Exception
            AddLine("Error handler triggered in SQLConfigMOFEdit.", enumLogType.Warning)
        End Try

    End Sub
#End Region

#Region "ES_SQL05, ES_SQL12, ES_SQL14"
    ''' <summary>
    ''' Each of the three wrappers fixes only the version label, class name and source namespace;
    ''' all of the MOF text comes from AppendSQLConfigView.
    ''' </summary>
    Private Sub SQL2005ConfigMOFEdits()
        ' 2005 maps to ES_SQL05 in the computermanagement namespace, which has no numeric suffix.
        AppendSQLConfigView("2005", "ES_SQL05", "computermanagement")
    End Sub

    Private Sub SQL2012ConfigMOFEdits()
        AppendSQLConfigView("2012", "ES_SQL12", "computermanagement11")
    End Sub

    Private Sub SQL2014ConfigMOFEdits()
        AppendSQLConfigView("2014", "ES_SQL14", "computermanagement12")
    End Sub

    ''' <summary>
    ''' The ES_SQL08 view of WriteSQL2008ConfigMof for another SQL Server version: the same
    ''' sqlServiceAdvancedProperty properties and keys, read from that version's WMI namespace.
    ''' Written once; the class line is the marker.
    ''' </summary>
    Private Sub AppendSQLConfigView(ByVal sVersion As String, ByVal sClass As String, ByVal sWMINamespace As String)
        Dim sw As IO.StreamWriter
        ' The marker is built from sClass. For SQL2012ConfigMOFEdits it is "class ES_SQL12", the
        ' same text written as the class line below.
        If CheckMOFforEdit("class " & sClass) = False Then
            sw = New IO.StreamWriter(msPathToEdit, True)
            Try
                sw.WriteLine("")
                sw.WriteLine("//----------------------------------------------------")
                sw.WriteLine("// SQL " & sVersion & " Properties")
                sw.WriteLine("//----------------------------------------------------")
                ' sWMINamespace is spliced after the escaped sqlserver path, so for 2014 the file
                ' reads ViewSpaces{"\\\\.\\root\\microsoft\\sqlserver\\computermanagement12"}. The
                ' value is inserted as is, without escaping.
                sw.WriteLine("[Union, ViewSources{""select IsReadOnly,PropertyIndex,PropertyName,PropertyNumValue,PropertyStrValue,PropertyValueType,ServiceName,SqlServiceType from sqlServiceAdvancedProperty""},ViewSpaces{""\\\\.\\root\\microsoft\\sqlserver\\" & sWMINamespace & """},dynamic,Provider(""MS_VIEW_INSTANCE_PROVIDER"")]")
                sw.WriteLine("")
                sw.WriteLine("class " & sClass)
                sw.WriteLine("")
                sw.WriteLine("{")
                sw.WriteLine("    [PropertySources{""IsReadOnly""}        ] boolean IsReadOnly; ")
                sw.WriteLine("    [PropertySources{""PropertyIndex""},key ] uint32 PropertyIndex;")
                sw.WriteLine("    [PropertySources{""PropertyName""},key  ] string PropertyName;")
                sw.WriteLine("    [PropertySources{""PropertyNumValue""}  ] uint32 PropertyNumValue;")
                sw.WriteLine("    [PropertySources{""PropertyStrValue""}  ] string PropertyStrValue;")
                sw.WriteLine("    [PropertySources{""PropertyValueType""} ] uint32 PropertyValueType;")
                sw.WriteLine("    [PropertySources{""ServiceName""},key ] string ServiceName;")
                sw.WriteLine("    [PropertySources{""SqlServiceType""},key ] uint32 SqlServiceType;")
                sw.WriteLine("};")
                sw.WriteLine("")
                sw.Flush()
                sw.Close()
                ' With sVersion "2012" the logs read "Config SQL 2012 Edit complete." or, on
                ' failure, "Error handler triggered in SQL2012ConfigMOFEdits.", naming the wrapper
                ' that supplied the version.
                AddLine("Config SQL " & sVersion & " Edit complete.", enumLogType.Information)
            Catch ex As Exception
                AddLine("Error handler triggered in SQL" & sVersion & "ConfigMOFEdits.", enumLogType.Warning)
            End Try
        End If
    End Sub
#End Region

#Region "ES_Printers"
    ''' <summary>
    ''' A view over Win32_Printer with the properties ES_Printers reports, keyed by DeviceID.
    ''' </summary>
    Private Sub PrinterConfigMOFEdit()
        Dim sw As IO.StreamWriter
        ' The marker is the class line written below.
        If CheckMOFforEdit("class ES_Printers") = False Then
            sw = New IO.StreamWriter(msPathToEdit, True)
            Try
                sw.WriteLine("")
                sw.WriteLine("//----------------------------------------------------")
                sw.WriteLine("// Ralrato Printer View")
                sw.WriteLine("//----------------------------------------------------")
                ' CapabilityDescriptions and PrinterPaperNames are string arrays in Win32_Printer,
                ' so they are declared with [] below to keep the source's array shape.
                sw.WriteLine("[Union, ViewSources{""Select CapabilityDescriptions,Default,DeviceID,DriverName,PrinterPaperNames,PortName from Win32_Printer""},ViewSpaces{""\\\\.\\root\\Cimv2""},dynamic,Provider(""MS_VIEW_INSTANCE_PROVIDER"")]")
                sw.WriteLine("")
                sw.WriteLine("class ES_Printers")
                sw.WriteLine("")
                sw.WriteLine("{")
                sw.WriteLine("    [PropertySources{""CapabilityDescriptions""}] string" & vbTab & "CapabilityDescriptions[];")
                sw.WriteLine("    [PropertySources{""Default""}         ] boolean" & vbTab & "Default;")
                ' DeviceID is the view's only key, so each printer appears once under its device
                ' identifier.
                sw.WriteLine("    [PropertySources{""DeviceID""}, Key   ] string" & vbTab & "DeviceID;")
                sw.WriteLine("    [PropertySources{""DriverName""}      ] string" & vbTab & "DriverName;")
                sw.WriteLine("    [PropertySources{""PrinterPaperNames""}] string" & vbTab & "PrinterPaperNames[];")
                sw.WriteLine("    [PropertySources{""PortName""}        ] string" & vbTab & "PortName;")
                sw.WriteLine("};")
                sw.WriteLine("")
                sw.Flush()
                sw.Close()
                AddLine("Config Printer Edit complete.", enumLogType.Information)
            Catch ex As Exception
                AddLine("Error handler triggered in PrinterConfigMOFEdit.", enumLogType.Warning)
            End Try
        End If
    End Sub
#End Region

#Region "ES_WEI"
    ''' <summary>
    ''' A view over Win32_WinSAT with the Windows Experience Index scores ES_WEI reports, keyed by
    ''' TimeTaken.
    ''' </summary>
    Private Sub WEIConfigMOFEdit()
        Dim sw As IO.StreamWriter
        ' The marker is the class line written below.
        If CheckMOFforEdit("class ES_WEI") = False Then
            sw = New IO.StreamWriter(msPathToEdit, True)
            Try
                sw.WriteLine("")
                sw.WriteLine("//----------------------------------------------------")
                sw.WriteLine("// Ralrato Windows Experience Index View")
                sw.WriteLine("//----------------------------------------------------")
                ' The scores stay real32 and WinSATAssessmentState stays uint32, so consumers
                ' receive the raw assessment state code without translation.
                sw.WriteLine("[Union, ViewSources{""Select TimeTaken,WinSPRLevel,WinSATAssessmentState,CPUScore,D3DScore,DiskScore,GraphicsScore,MemoryScore from Win32_WinSAT""},ViewSpaces{""\\\\.\\root\\Cimv2""},dynamic,Provider(""MS_VIEW_INSTANCE_PROVIDER"")]")
                sw.WriteLine("")
                sw.WriteLine("class ES_WEI")
                sw.WriteLine("")
                sw.WriteLine("{")
                sw.WriteLine("    [PropertySources{""TimeTaken""}, Key  ] string" & vbTab & "TimeTaken;")
                sw.WriteLine("    [PropertySources{""WinSPRLevel""}     ] real32" & vbTab & "WinSPRLevel;")
                sw.WriteLine("    [PropertySources{""WinSATAssessmentState""}] uint32" & vbTab & "WinSATAssessmentState;")
                sw.WriteLine("    [PropertySources{""CPUScore""}        ] real32" & vbTab & "CPUScore;")
                sw.WriteLine("    [PropertySources{""D3DScore""}        ] real32" & vbTab & "D3DScore;")
                sw.WriteLine("    [PropertySources{""DiskScore""}       ] real32" & vbTab & "DiskScore;")
                sw.WriteLine("    [PropertySources{""GraphicsScore""}   ] real32" & vbTab & "GraphicsScore;")
                sw.WriteLine("    [PropertySources{""MemoryScore""}     ] real32" & vbTab & "MemoryScore;")
                sw.WriteLine("};")
                sw.WriteLine("")
                sw.Flush()
                sw.Close()
                AddLine("Config WEI Edit complete.", enumLogType.Information)
            Catch ex As Exception
                AddLine("Error handler triggered in WEIConfigMOFEdit.", enumLogType.Warning)
            End Try
        End If
    End Sub
#End Region

#Region "Proxy"
    ''' <summary>
    ''' Defines a registry-backed Proxy class with a single instance whose three properties
    ''' RegPropProv reads from registry values.
    ''' </summary>
    Private Sub AddInProxyEditToConfig()
        Dim sw As IO.StreamWriter
        ' The check text "Ralrato - Proxy" is the exact comment line this block writes first.
        If CheckMOFforEdit("Ralrato - Proxy") = False Then
            sw = New IO.StreamWriter(msPathToEdit, True)
            Try
                sw.WriteLine("")
                sw.WriteLine("// Ralrato - Proxy")
                sw.WriteLine("//----------------------------------------------------")
                sw.WriteLine("#pragma namespace (""\\\\.\\root\\cimv2"")")
                ' deleteclass removes any existing Proxy class before the definition below, and
                ' NOFAIL keeps the compile going when no such class exists. Recompiling the file
                ' therefore replaces the class instead of merging into it.
                sw.WriteLine("#pragma deleteclass(""Proxy"",NOFAIL)")
                sw.WriteLine("[DYNPROPS]")
                sw.WriteLine("Class Proxy")
                sw.WriteLine("{")
                ' KeyName is the only key, and the single instance below fixes it to "Proxy".
                sw.WriteLine("[key] string KeyName;")
                sw.WriteLine("Uint32 ProxyEnable;")
                sw.WriteLine("string ProxyServer;")
                sw.WriteLine("string ProxyOverride;")
                sw.WriteLine("};")
                sw.WriteLine("")
                sw.WriteLine("[DYNPROPS]")
                sw.WriteLine("Instance of Proxy")
                sw.WriteLine("{")
                sw.WriteLine("Keyname=""Proxy"";")
                ' All three values come from HKLM\SOFTWARE\Ralrato\Custom\Proxy, the value name
                ' being the text after the last pipe.
                sw.WriteLine("[PropertyContext(""Local|HKEY_LOCAL_MACHINE\\SOFTWARE\\Ralrato\\Custom\\Proxy|ProxyEnable""), Dynamic,Provider(""RegPropProv"")] ProxyEnable;")
                sw.WriteLine("[PropertyContext(""Local|HKEY_LOCAL_MACHINE\\SOFTWARE\\Ralrato\\Custom\\Proxy|ProxyServer""), Dynamic,Provider(""RegPropProv"")] ProxyServer;")
                sw.WriteLine("[PropertyContext(""Local|HKEY_LOCAL_MACHINE\\SOFTWARE\\Ralrato\\Custom\\Proxy|ProxyOverride""), Dynamic,Provider(""RegPropProv"")] ProxyOverride;")
                sw.WriteLine("};")
                ' The closing comment pairs with the opening marker line, bracketing the block in
                ' the file.
                sw.WriteLine("// Ralrato - End of Proxy")

                sw.Flush()
                sw.Close()
                AddLine("Config Proxy Edit complete.", enumLogType.Information)

            Catch ex As Exception
                AddLine("Error handler triggered in Proxy Edit.", enumLogType.Warning)
            End Try
        End If

    End Sub
#End Region

#Region "Edit OS"
    ''' <summary>
    ''' Its output is identical to OSConfigMOFEdit's, and it uses the same "class ES_OS" marker.
    ''' Only the failure log differs, because this one appends ex.Message. Changes to the ES_OS view
    ''' need to be made in both.
    ''' </summary>
    Private Sub EditOSConfigMOF()
        Dim sw As IO.StreamWriter
        If CheckMOFforEdit("class ES_OS") = False Then
            sw = New IO.StreamWriter(msPathToEdit, True)
            Try
                sw.WriteLine("")
                sw.WriteLine("//----------------------------------------------------")
                sw.WriteLine("// Ralrato Operating System View")
                sw.WriteLine("//----------------------------------------------------")
                sw.WriteLine("[Union, ViewSources{""Select InstallDate,LastBootUpTime,Name,RegisteredUser from Win32_OperatingSystem""},ViewSpaces{""\\\\.\\root\\Cimv2""},dynamic,Provider(""MS_VIEW_INSTANCE_PROVIDER"")]")
                sw.WriteLine("")
                sw.WriteLine("class ES_OS")
                sw.WriteLine("")
                sw.WriteLine("{")
                sw.WriteLine("    [PropertySources{""InstallDate""}   ]  datetime" & vbTab & "InstallDate; ")
                sw.WriteLine("    [PropertySources{""LastBootUpTime""} ] datetime" & vbTab & "LastBootUpTime;")
                sw.WriteLine("    [PropertySources{""Name""}, Key" & vbTab & "] string" & vbTab & "Name;")
                sw.WriteLine("    [PropertySources{""RegisteredUser""}  ] string" & vbTab & "RegisteredUser;")
                sw.WriteLine("};")
                sw.WriteLine("")
                sw.Flush()
                sw.Close()
                AddLine("Config OS Edit complete.", enumLogType.Information)

            Catch ex As Exception
                AddLine("Error handler triggered in OSConfigMOFEdi: " & ex.Message, enumLogType.Warning)
            End Try
        End If

    End Sub
#End Region

#Region "BDD"
    ''' <summary>
    ''' Defines Microsoft_BDD_Info with a single instance. RegPropProv reads its properties from
    ''' values under HKEY_LOCAL_MACHINE\Software\Microsoft\Deployment 4.
    ''' </summary>
    Private Sub BDDConfigMOFEdit()
        Dim sw As IO.StreamWriter
        ' The check text "Ralrato - BDD" is the exact comment line this block writes first.
        If CheckMOFforEdit("Ralrato - BDD") = False Then
            sw = New IO.StreamWriter(msPathToEdit, True)
            Try
                sw.WriteLine("")
                sw.WriteLine("// Ralrato - BDD")
                sw.WriteLine("//----------------------------------------------------")
                sw.WriteLine("#pragma namespace (""\\\\.\\root\\cimv2"")")
                ' As in the Proxy block, any existing Microsoft_BDD_Info class is dropped before
                ' redefinition, and NOFAIL tolerates its absence.
                sw.WriteLine("#pragma deleteclass(""Microsoft_BDD_Info"",NOFAIL)")
                sw.WriteLine("[DYNPROPS]")
                sw.WriteLine("Class Microsoft_BDD_Info ")
                sw.WriteLine("{")
                ' InstanceKey is the only key. The instance below fixes it to "@", so exactly one
                ' instance exists.
                sw.WriteLine("[key] string InstanceKey;")
                sw.WriteLine("string DeploymentMethod;")
                sw.WriteLine("string DeploymentType;")
                sw.WriteLine("datetime DeploymentTimestamp;")
                sw.WriteLine("string BuildID;")
                sw.WriteLine("string BuildName;")
                sw.WriteLine("string BuildVersion;")
                sw.WriteLine("string OSDPackageID;")
                sw.WriteLine("string OSDProgramName;")
                sw.WriteLine("string TaskSequenceID;")
                sw.WriteLine("string TaskSequenceName;")
                sw.WriteLine("string TaskSequenceVersion;")
                sw.WriteLine("string DeviceClass;")
                sw.WriteLine("};")
                sw.WriteLine("")
                sw.WriteLine("[DYNPROPS]")
                sw.WriteLine("Instance of Microsoft_BDD_Info")
                sw.WriteLine("{")
                sw.WriteLine("InstanceKey =""@"";")
                ' The registry value names contain spaces ("Deployment Method") while the property
                ' names do not. The mapping uses only the text after the last pipe, so the spaces
                ' must be kept there exactly.
                sw.WriteLine("[PropertyContext(""local|HKEY_LOCAL_MACHINE\\Software\\Microsoft\\Deployment 4|Deployment Method""), Dynamic,Provider(""RegPropProv"")] DeploymentMethod;")
                sw.WriteLine("[PropertyContext(""local|HKEY_LOCAL_MACHINE\\Software\\Microsoft\\Deployment 4|Deployment Type""), Dynamic,Provider(""RegPropProv"")] DeploymentType;")
                sw.WriteLine("[PropertyContext(""local|HKEY_LOCAL_MACHINE\\Software\\Microsoft\\Deployment 4|Deployment Timestamp""), Dynamic,Provider(""RegPropProv"")] DeploymentTimestamp;")
                sw.WriteLine("[PropertyContext(""local|HKEY_LOCAL_MACHINE\\Software\\Microsoft\\Deployment 4|Build ID""), Dynamic,Provider(""RegPropProv"")] BuildID;")
                sw.WriteLine("[PropertyContext(""local|HKEY_LOCAL_MACHINE\\Software\\Microsoft\\Deployment 4|Build Name""), Dynamic,Provider(""RegPropProv"")] BuildName;")
                sw.WriteLine("[PropertyContext(""local|HKEY_LOCAL_MACHINE\\Software\\Microsoft\\Deployment 4|Build Version""), Dynamic,Provider(""RegPropProv"")] BuildVersion;")
                sw.WriteLine("[PropertyContext(""local|HKEY_LOCAL_MACHINE\\Software\\Microsoft\\Deployment 4|OSD Package ID""), Dynamic,Provider(""RegPropProv"")] OSDPackageID;")
                sw.WriteLine("[PropertyContext(""local|HKEY_LOCAL_MACHINE\\Software\\Microsoft\\Deployment 4|OSD Program Name""), Dynamic,Provider(""RegPropProv"")] OSDProgramName;")
                sw.WriteLine("[PropertyContext(""local|HKEY_LOCAL_MACHINE\\Software\\Microsoft\\Deployment 4|Task Sequence ID""), Dynamic,Provider(""RegPropProv"")] TaskSequenceID;")
                sw.WriteLine("[PropertyContext(""local|HKEY_LOCAL_MACHINE\\Software\\Microsoft\\Deployment 4|Task Sequence Name""), Dynamic,Provider(""RegPropProv"")] TaskSequenceName;")
                sw.WriteLine("[PropertyContext(""local|HKEY_LOCAL_MACHINE\\Software\\Microsoft\\Deployment 4|Task Sequence Version""), Dynamic,Provider(""RegPropProv"")] TaskSequenceVersion;")
                sw.WriteLine("[PropertyContext(""local|HKEY_LOCAL_MACHINE\\Software\\Microsoft\\Deployment 4|Device Class""), Dynamic,Provider(""RegPropProv"")] DeviceClass;")
                sw.WriteLine("};")
                sw.WriteLine("// Ralrato - End of BDD")

                sw.Flush()
                sw.Close()
                AddLine("Config BDD Edit complete.", enumLogType.Information)

            Catch ex As Exception
                AddLine("Error handler triggered in BDD CONFIG Edit.", enumLogType.Warning)
            End Try
        End If

    End Sub
#End Region

#Region "WRITE SHARE"
    ''' <summary>
    ''' Defines ES_Shares as a union view over five Win32_Share properties, keyed by Name.
    ''' </summary>
    Private Sub ShareConfigMOFEdit()
        Dim sw As IO.StreamWriter
        If CheckMOFforEdit("class ES_Shares") = False Then
            sw = New IO.StreamWriter(msPathToEdit, True)
            Try
                sw.WriteLine("")
                sw.WriteLine("//----------------------------------------------------")
                sw.WriteLine("//Ralrato Shares")
                sw.WriteLine("//----------------------------------------------------")
                sw.WriteLine("[Union, ViewSources{""Select Name, Caption, Description, Path, Type from Win32_Share""},ViewSpaces{""\\\\.\\root\\Cimv2""},dynamic,Provider(""MS_VIEW_INSTANCE_PROVIDER"")]")
                sw.WriteLine("")
                sw.WriteLine("class ES_Shares")
                sw.WriteLine("")
                sw.WriteLine("{")
                sw.WriteLine("    [PropertySources{""Caption""}   ]   string" & vbTab & "Caption;")
                sw.WriteLine("    [PropertySources{""Description""} ]  string" & vbTab & "Description;")
                sw.WriteLine("    [PropertySources{""Name""}, Key" & vbTab & "] string" & vbTab & "Name;")
                sw.WriteLine("    [PropertySources{""Path""}   ]  string" & vbTab & "Path;")
                ' Type is spelled UInt32. MOF type names are case-insensitive, so this is the same
                ' uint32 type used elsewhere.
                sw.WriteLine("    [PropertySources{""Type""} ] UInt32" & vbTab & "Type;")
                sw.WriteLine("};")
                sw.WriteLine("")
                sw.Flush()
                sw.Close()
                AddLine("Config Share Edit complete.", enumLogType.Information)


            Catch ex As Exception
                AddLine("Error handler triggered in ShareConfigMOFEdit.", enumLogType.Warning)
            End Try
        End If

    End Sub
#End Region

#Region "Package"
    ''' <summary>
    ''' Defines two RegProv classes, PackageInv and PackageInv_64. With ClassContext, RegProv turns
    ''' each subkey of the Custom\Package key into one instance: the subkey name goes into KeyName,
    ''' and each PropertyContext names the value read from that subkey.
    ''' </summary>
    Private Sub PackageConfigMOFEdit()
        Dim sw As IO.StreamWriter
        ' The marker is the opening comment line written below.
        If CheckMOFforEdit("Ralrato - PackageINV") = False Then
            sw = New IO.StreamWriter(msPathToEdit, True)
            Try
                sw.WriteLine("")
                sw.WriteLine("// Ralrato - PackageINV")
                sw.WriteLine("//----------------------------------------------------")
                sw.WriteLine("#pragma namespace (""\\\\.\\root\\cimv2"")")
                ' deleteclass names "PackageINV" while the class is declared "PackageInv". MOF
                ' class names are case-insensitive, so this deletes the same class.
                sw.WriteLine("#pragma deleteclass(""PackageINV"",NOFAIL)")
                sw.WriteLine("[dynamic, provider(""RegProv""), ClassContext(""Local|HKEY_LOCAL_MACHINE\\SOFTWARE\\Ralrato\\Custom\\Package"")]")
                sw.WriteLine("Class PackageInv")
                sw.WriteLine("{")
                sw.WriteLine("[key] string KeyName;")
                sw.WriteLine("[PropertyContext(""UserId"")] String UserId;")
                sw.WriteLine("[PropertyContext(""PackageID"")] String PackageID;")
                sw.WriteLine("[PropertyContext(""GUID"")] String GUID;")
                sw.WriteLine("[PropertyContext(""ProgramID"")] String ProgramID;")
                sw.WriteLine("[PropertyContext(""RunStartTime"")] String RunStartTime;")
                sw.WriteLine("[PropertyContext(""State"")] String State;")
                sw.WriteLine("[PropertyContext(""SuccessOrFailureCode"")] String SuccessOrFailureCode;")
                sw.WriteLine("[PropertyContext(""SuccessOrFailureReason"")] String SuccessOrFailureReason;")
                sw.WriteLine("};")
                ' This closing comment labels the first class as the 32 Bit one, paired with the
                ' 64 Bit end line written after the second class.
                sw.WriteLine("// Ralrato - End PackageINV 32 Bit")
                sw.WriteLine("")
                sw.WriteLine("// Ralrato - PackageINV_64")
                sw.WriteLine("//----------------------------------------------------")
                sw.WriteLine("#pragma namespace (""\\\\.\\root\\cimv2"")")
                sw.WriteLine("#pragma deleteclass(""PackageINV_64"",NOFAIL)")
                ' The second class uses the same ClassContext key and properties as the first; the
                ' two differ only in class name and surrounding comments.
                sw.WriteLine("[dynamic, provider(""RegProv""), ClassContext(""Local|HKEY_LOCAL_MACHINE\\SOFTWARE\\Ralrato\\Custom\\Package"")]")
                sw.WriteLine("Class PackageInv_64")
                sw.WriteLine("{")
                sw.WriteLine("[key] string KeyName;")
                sw.WriteLine("[PropertyContext(""UserId"")] String UserId;")
                sw.WriteLine("[PropertyContext(""PackageID"")] String PackageID;")
                sw.WriteLine("[PropertyContext(""GUID"")] String GUID;")
                sw.WriteLine("[PropertyContext(""ProgramID"")] String ProgramID;")
                sw.WriteLine("[PropertyContext(""RunStartTime"")] String RunStartTime;")
                sw.WriteLine("[PropertyContext(""State"")] String State;")
                sw.WriteLine("[PropertyContext(""SuccessOrFailureCode"")] String SuccessOrFailureCode;")
                sw.WriteLine("[PropertyContext(""SuccessOrFailureReason"")] String SuccessOrFailureReason;")
                sw.WriteLine("};")
                sw.WriteLine("// Ralrato - End PackageINV 64 Bit")

                ' Both classes are written by one writer, so a write failure partway through can
                ' leave only the first class appended.
                sw.Flush()
                sw.Close()
                AddLine("Config Package Edit complete.", enumLogType.Information)

            Catch ex As Exception
                AddLine("Error handler triggered in Config Package Edit.", enumLogType.Warning)
            End Try
        End If

    End Sub
#End Region
End Module

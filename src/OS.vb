' Detects the runtime, the operating system, the process bitness, the presence of Wine and the
' core count once, in the module's shared constructor, and keeps them in read-only fields. The
' constructor picks Mono or .NET by looking up the Mono.Runtime type. It then runs
' operating-system probes in order until one returns a non-empty name: Android, Linux and macOS
' under Mono, or ReactOS and then Windows otherwise. Each probe runs an external tool, reads
' release files or calls native version APIs, and returns Nothing on any exception so that the
' next probe runs. The final name is matched by substring to pick the OperatingSystems value, and
' ToString joins the name, a Wine marker, the bitness and the runtime into two lines.
Imports System.IO
Imports TelviZa.Core

''' <summary>
''' Gathers information of the current Operating System used
''' </summary>
''' <remarks>Methods here are intended to be forward-compatible. (Only <see cref="ToString">ToString()</see> is included here, to avoid clashes with Objects and avoid confusion as the ToString method is being overridden)</remarks>
Public Module OS
    ''' <summary>
    ''' Holds the Result of the macro <see cref="RuntimeName"/>
    ''' </summary>
    Public ReadOnly Runtime As Runtimes
    ''' <summary>
    ''' Stores the Framework name and version number information
    ''' </summary>
    Public ReadOnly RuntimeName As String
    ''' <summary>
    ''' Stores the kind of operating system the program is running on.
    ''' </summary>
    Public ReadOnly OperatingSystem As OperatingSystems
    ''' <summary>
    ''' Set only on the .NET path when the ReactOS probe gave no name, so it stays Nothing under
    ''' Mono and on ReactOS.
    ''' </summary>
    Friend ReadOnly OperatingSystemVersion As OperatingSystem
    ''' <summary>
    ''' Holds the Result of the macro <see cref="OperatingSystemName"/>
    ''' </summary>
    Friend ReadOnly OperatingSystemName As String
    ''' <summary>
    ''' Derived from IntPtr.Size, so it gives the width of the running process rather than of the
    ''' system.
    ''' </summary>
    Public ReadOnly BitWidth As Bitness
    ''' <summary>
    ''' Read by ToString to insert "(Wine)" after the system name.
    ''' </summary>
    Public ReadOnly IsInWine As Boolean
    ''' <summary>
    ''' Count of logical processors seen by the process; it stays 0 if the constructor threw before
    ''' reaching it.
    ''' </summary>
    Public ReadOnly CoreCount As Integer
    ''' <summary>
    ''' Shared module constructor that runs once, before any member is first used. Its order
    ''' matters: Runtime must be set before the probes are chosen, OperatingSystemName must be
    ''' filled before it is classified, and BitWidth must be set before ToString reads it through
    ''' GetBitnessName.
    ''' </summary>
    Sub New()
        Try
            ' The Mono.Runtime type only resolves under Mono, so Nothing here selects DotNet.
            Dim TestMono As Type = Type.GetType("Mono.Runtime")
            Runtime = If(Not TestMono Is Nothing, Runtimes.Mono, Runtimes.DotNet)
            Select Case Runtime
                Case Runtimes.Mono
                    RuntimeName = "Mono Framework " & Environment.Version.ToString
                Case Else
                    RuntimeName = "Microsoft .Net Framework " & Environment.Version.ToString
            End Select
            Select Case Runtime
                Case Runtimes.Mono
                    ' Each probe runs only while the name is still empty, so the first probe that
                    ' returns text wins and the later ones are skipped.
                    If String.IsNullOrEmpty(OperatingSystemName) Then OperatingSystemName = GetOS_Android()
                    If String.IsNullOrEmpty(OperatingSystemName) Then OperatingSystemName = GetOS_Linux()
                    If String.IsNullOrEmpty(OperatingSystemName) Then OperatingSystemName = GetOS_MacOS()
                Case Else
                    If String.IsNullOrEmpty(OperatingSystemName) Then OperatingSystemName = GetOS_ReactOS()
                    ' The raw Environment.OSVersion is kept and mapped to a product name; when the
                    ' mapping finds no case it returns Nothing and the "(unknown)" fallback below
                    ' applies.
                    If String.IsNullOrEmpty(OperatingSystemName) Then
                        OperatingSystemVersion = GetOS_Windows()
                        OperatingSystemName = GetOSName_Windows(OperatingSystemVersion)
                    End If
            End Select
            If String.IsNullOrEmpty(OperatingSystemName) Then OperatingSystemName = "(unknown)"

            OperatingSystem = OperatingSystems.Unknown
            Dim OS As String = OperatingSystemName.ToLowerInvariant
            ' Under .NET any name without "reactos", including "(unknown)", is classed as Windows.
            If Runtime = Runtimes.DotNet Then
                If OS.Contains("reactos") Then
                    OperatingSystem = OperatingSystems.ReactOS
                Else
                    OperatingSystem = OperatingSystems.Windows
                End If
            Else
                ' The checks run in order and a later match overwrites an earlier one, so a name
                ' containing both "android" and "linux" ends as Linux. A distribution name
                ' containing none of these words stays Unknown.
                If OS.Contains("mac os") Then OperatingSystem = OperatingSystems.MacOS
                If OS.Contains("android") Then OperatingSystem = OperatingSystems.Android
                If OS.Contains("linux") OrElse OS.Contains("suse") Then OperatingSystem = OperatingSystems.Linux
            End If
            ' For example, a 64-bit process has 8-byte pointers and gets Bit64, while a 32-bit
            ' process on a 64-bit system gets Bit32.
            Select Case IntPtr.Size
                Case 2
                    BitWidth = Bitness.Bit16
                Case 4
                    BitWidth = Bitness.Bit32
                Case 8
                    BitWidth = Bitness.Bit64
                Case Else
                    BitWidth = Bitness.Unknown
            End Select
            ' Any non-empty WINESERVER value in the process environment is taken to mean Wine.
            If Not String.IsNullOrEmpty(Environment.GetEnvironmentVariable("WINESERVER", EnvironmentVariableTarget.Process)) Then IsInWine = True
            CoreCount = Environment.ProcessorCount
        Catch Ex As Exception
            ' Fields not yet assigned when an exception is thrown keep their defaults: Nothing for
            ' the strings, 0 for CoreCount, and the zero members Unknown and DotNet for the enums.
            Debugger.Break()
        End Try
    End Sub
    ''' <summary>
    ''' Outputs a formatted string containing the main results of this Module
    ''' </summary>
    ''' <returns>Formatted string containing the main results of this Module</returns>
    Public Function ToString() As String
        ' Output has the form "System: <name> (Wine) 64 Bit", a new line, then "Framework:
        ' <runtime name>". When BitWidth is Unknown the bitness text is empty, which leaves a
        ' trailing space after the name.
        If IsInWine Then
            Return "System: " & OperatingSystemName & " (Wine) " & GetBitnessName() & Environment.NewLine _
                   & "Framework: " & RuntimeName
        Else
            Return "System: " & OperatingSystemName & " " & GetBitnessName() & Environment.NewLine _
                   & "Framework: " & RuntimeName
        End If
    End Function
    ''' <summary>
    ''' Asks getprop for the release number. Where getprop cannot be started, Start throws and
    ''' Nothing is returned, so the constructor goes on to the Linux probe.
    ''' </summary>
    Private Function GetOS_Android() As String
        Try
            Dim Result As String
            Using PC As New Process
                PC.StartInfo.CreateNoWindow = True
                PC.StartInfo.FileName = "getprop"
                PC.StartInfo.Arguments = "ro.build.version.release"
                PC.StartInfo.RedirectStandardOutput = True
                PC.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                PC.StartInfo.UseShellExecute = False
                PC.Start()
                ' ReadToEnd blocks until the child closes its output, so all of the text is read
                ' before Using disposes the process.
                Result = PC.StandardOutput.ReadToEnd()
            End Using
            ' Trim removes the newline that getprop's output ends with; the OSVersion text is
            ' appended in brackets.
            Return "Android " & Result.Trim & " (" & Environment.OSVersion.ToString & ")"
        Catch
            Return Nothing
        End Try
    End Function
    Private Function GetOS_Linux() As String
        Try
            Dim FileList As New List(Of String)
            ' Collects every file in /etc whose name ends in "release", and the lines of all of
            ' them are pooled before any search starts.
            Dim ReleaseFiles = Directory.GetFiles("/etc/", "*release")
            For Each Release In ReleaseFiles
                ' FileShare.ReadWrite lets a file be opened even when another process holds it
                ' open for writing.
                Using File As New FileStream(Release, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Using Reader As New StreamReader(File)
                        Do Until Reader.EndOfStream
                            Dim line = Reader.ReadLine
                            FileList.Add(line)
                        Loop
                    End Using
                End Using
            Next
            ' The first pooled line that starts with either key is returned, so a NAME line that
            ' comes before a PRETTY_NAME line wins.
            For Each Line In FileList
                If Line.ToUpperInvariant.StartsWith("PRETTY_NAME") Then
                    ' For PRETTY_NAME="Example Linux 1.0", Substring(11) leaves ="Example Linux
                    ' 1.0", and Trim strips the equals sign, the quotes and the spaces to give
                    ' Example Linux 1.0. A colon separator is stripped the same way.
                    Return Line.Substring(11).Trim("="c, ":"c, """"c, " "c)
                ElseIf Line.ToUpperInvariant.StartsWith("NAME") Then
                    Return Line.Substring(4).Trim("="c, ":"c, """"c, " "c)
                End If
            Next
            ' No release files or no matching line gives Nothing, so the macOS probe runs next.
            Return Nothing
        Catch
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Runs sw_vers and reads its ProductName and ProductVersion lines. If the tool cannot start,
    ''' Nothing is returned and the name becomes "(unknown)".
    ''' </summary>
    Private Function GetOS_MacOS() As String
        Try
            Dim ReturnList As New List(Of String)
            Using PC As New Process
                PC.StartInfo.CreateNoWindow = True
                PC.StartInfo.FileName = "sw_vers"
                PC.StartInfo.RedirectStandardOutput = True
                PC.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                PC.StartInfo.UseShellExecute = False
                PC.Start()
                Do Until PC.StandardOutput.EndOfStream
                    ReturnList.Add(PC.StandardOutput.ReadLine)
                Loop
            End Using
            Dim OSName As String = String.Empty, OSVersion As String = String.Empty
            For Each Line In ReturnList
                ' Takes the text after the first colon and trims it, so "ProductVersion:\t10.11.6"
                ' yields "10.11.6".
                If Line.StartsWith("ProductName:") Then OSName = Line.Substring(Line.IndexOf(":") + 1).Trim
                If Line.StartsWith("ProductVersion:") Then OSVersion = Line.Substring(Line.IndexOf(":") + 1).Trim
            Next
            ' With no code name the result is "<ProductName> <ProductVersion> (<OSVersion>)";
            ' otherwise the code name is inserted between the product name and the version.
            Dim CodeName As String = GetOSName_MacOS(OSVersion)
            If String.IsNullOrEmpty(CodeName) Then Return OSName & " " & OSVersion & " (" & Environment.OSVersion.ToString & ")"
            Return OSName & " " & CodeName & " " & OSVersion & " (" & Environment.OSVersion.ToString & ")"
        Catch
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Like with a trailing * matches any suffix, so "10.9.5" matches "10.9*". The two-digit minors
    ''' are tested before "10.1*" because that pattern would also match 10.10, 10.11 and 10.12.
    ''' Unmatched or empty versions return Nothing.
    ''' </summary>
    Private Function GetOSName_MacOS(ByVal Version As String) As String
        If Version Like "10.12*" Then Return "Sierra"
        If Version Like "10.11*" Then Return "El Capitan"
        If Version Like "10.10*" Then Return "Yosemite"
        If Version Like "10.9*" Then Return "Mavericks"
        If Version Like "10.8*" Then Return "Mountain Leopard"
        If Version Like "10.7*" Then Return "Lion"
        If Version Like "10.6*" Then Return "Snow Leopard"
        If Version Like "10.5*" Then Return "Leopard"
        If Version Like "10.4*" Then Return "Tiger"
        If Version Like "10.3*" Then Return "Panther"
        If Version Like "10.2*" Then Return "Jaguar"
        If Version Like "10.1*" Then Return "Puma"
        If Version Like "10.0*" Then Return "Cheetah"
        Return Nothing
    End Function
    ''' <summary>
    ''' Runs "cmd.exe /C ver" and builds "ReactOS &lt;version&gt;" only when the output mentions
    ''' ReactOS.
    ''' </summary>
    Private Function GetOS_ReactOS() As String
        Try
            Dim ReturnedString As String = Nothing
            Using PC As New Process
                PC.StartInfo.CreateNoWindow = True
                PC.StartInfo.FileName = "cmd.exe"
                PC.StartInfo.Arguments = "/C ver"
                PC.StartInfo.RedirectStandardOutput = True
                PC.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                PC.StartInfo.UseShellExecute = False
                PC.Start()
                Dim Result = PC.StandardOutput.ReadToEnd()
                If Result.Contains("ReactOS") Then
                    ReturnedString = "ReactOS "
                    Try
                        ' Splitting on both CR and LF with RemoveEmptyEntries keeps each CRLF pair
                        ' from producing empty lines.
                        Dim Lines() = Result.Split(Environment.NewLine.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                        For Each Line In Lines
                            ' Substring(8) drops the word VERSION and the one character after it,
                            ' and appends the rest to "ReactOS ".
                            If Line.ToUpperInvariant.StartsWith("VERSION") Then ReturnedString &= Line.Substring(8).Trim
                        Next
                    Catch
                        Return Nothing
                    End Try
                End If
            End Using
            ' When the output lacked "ReactOS", ReturnedString is still Nothing, so Trim throws
            ' and the outer Catch returns Nothing, which sends the constructor on to Windows
            ' detection. Otherwise Trim drops the trailing space left when no version line was
            ' found.
            Return ReturnedString.Trim
        Catch
            Return Nothing
        End Try
    End Function
    Private Function GetOS_Windows() As OperatingSystem
        Return Environment.OSVersion
    End Function
    ''' <summary>
    ''' The case is chosen from the managed version numbers, and the edition text comes from the
    ''' native OSVersionInfoEX structure filled by GetVersionEx.
    ''' </summary>
    Private Function GetOSName_Windows(ByVal Version As OperatingSystem) As String
        'X = Major
        'Y = Minor
        'Z = Build
        Dim OSVersionInfo As New NativeTypes.OSVersionInfoEX
        Try
            ' The size field must hold the structure size before the call. A size of 0 then marks
            ' failure, so every edition lookup below is skipped and the edition text stays empty.
            OSVersionInfo.OSVersionInfoSize = System.Runtime.InteropServices.Marshal.SizeOf(OSVersionInfo.GetType)
            If Not NativeMethods.GetVersionEx(OSVersionInfo) Then OSVersionInfo.OSVersionInfoSize = 0
        Catch
            OSVersionInfo.OSVersionInfoSize = 0
        End Try
        ' Any major, minor, build or revision combination without a matching case falls through to
        ' the final Return Nothing.
        Select Case Version.Version.Major
            Case 1
                Return "Windows 1 (" & Version.ToString & ")"
            Case 2
                Return "Windows 2 (" & Version.ToString & ")"
            Case 3
                Select Case Version.Version.Minor
                    Case 0
                        Return "Windows 3 (" & Version.ToString & ")"
                    Case 10
                        Return "Windows NT 3.1 (" & Version.ToString & ")"
                    Case 11
                        Return "Windows for Workgroups 3.11 (" & Version.ToString & ")"
                    Case 50
                        Return "Windows NT 3.5 (" & Version.ToString & ")"
                    Case 51
                        Return "Windows NT 3.51 (" & Version.ToString & ")"
                End Select
            Case 4
                Select Case Version.Version.Minor
                    Case 0
                        ' For 4.0 the Revision decides the name. 950 and 1111 give Windows 95
                        ' variants, and 1381 gives NT 4.0, whose edition comes from ProductType
                        ' and the Enterprise suite bit, with Server and Domain Controller sharing
                        ' the server texts.
                        Select Case Version.Version.Revision
                            Case 950
                                Return "Windows 95 a (" & Version.ToString & ")"
                            Case 1111
                                Return "Windows 95 b (" & Version.ToString & ")"
                            Case 1381
                                Dim Edition As String = String.Empty
                                If OSVersionInfo.OSVersionInfoSize > 0 Then
                                    Select Case OSVersionInfo.ProductType
                                        Case NativeTypes.ProductType.Workstation      ''Workstation
                                            Edition = " Workstation"
                                        Case NativeTypes.ProductType.Server, NativeTypes.ProductType.Domain_Controller   ''Server, Domain Controller
                                            If CBool(OSVersionInfo.SuiteMask And NativeTypes.SuiteMask.Enterprise) Then
                                                Edition = " Enterprise Server"
                                            Else
                                                Edition = " Standard Server"
                                            End If
                                    End Select
                                End If
                                Return "Windows NT 4.0" & Edition & " (" & Version.ToString & ")"
                        End Select
                    Case 3
                        Select Case Version.Version.Build
                            Case 1212, 1214
                                Return "Windows 95 b (" & Version.ToString & ")"
                            Case 1216
                                Return "Windows 95 c (" & Version.ToString & ")"
                        End Select
                    Case 10
                        ' Build 1998 gives plain Windows 98; any other build of 4.10 is reported
                        ' as Second Edition.
                        Select Case Version.Version.Build
                            Case 1998
                                Return "Windows 98 (" & Version.ToString & ")"
                            Case Else
                                Return "Windows 98 Second Edition (" & Version.ToString & ")"
                        End Select
                    Case 90
                        ' Rewrites any "Windows 98" text inside the OSVersion string; text without
                        ' it is kept unchanged.
                        Return "Windows ME (" & Version.ToString.Replace("Windows 98", "Windows ME") & ")"
                End Select
            Case 5
                Dim Edition As String = String.Empty
                ' The edition is worked out before the minor switch, so 5.0, 5.1 and 5.2 share it.
                ' For example, Workstation with the Personal suite bit and minor 1 gives "Windows
                ' XP Home (" followed by the OSVersion text.
                If OSVersionInfo.OSVersionInfoSize > 0 Then
                    Select Case OSVersionInfo.ProductType
                        Case NativeTypes.ProductType.Workstation      ''Workstation
                            If CBool(OSVersionInfo.SuiteMask And NativeTypes.SuiteMask.Personal) Then
                                Edition = " Home"
                            Else
                                Edition = " Professional"
                            End If
                        Case NativeTypes.ProductType.Server      ''Server
                            If CBool(OSVersionInfo.SuiteMask And NativeTypes.SuiteMask.DataCenter) Then
                                Edition = " Datacenter Server"
                            ElseIf CBool(OSVersionInfo.SuiteMask And NativeTypes.SuiteMask.Enterprise) Then
                                Edition = " Advanced Server"
                            Else
                                Edition = " Server"
                            End If
                        Case NativeTypes.ProductType.Domain_Controller      ''Domain Controller
                            If CBool(OSVersionInfo.SuiteMask And NativeTypes.SuiteMask.DataCenter) Then
                                Edition = " Datacenter"
                            ElseIf CBool(OSVersionInfo.SuiteMask And NativeTypes.SuiteMask.Enterprise) Then
                                Edition = " Enterprise"
                            ElseIf CBool(OSVersionInfo.SuiteMask And NativeTypes.SuiteMask.Blade) Then
                                Edition = " Web Edition"
                            Else
                                Edition = " Standard"
                            End If
                    End Select
                End If
                Select Case Version.Version.Minor
                    Case 0
                        Return "Windows 2000" & Edition & " (" & Version.ToString & ")"
                    Case 1
                        Return "Windows XP" & Edition & " (" & Version.ToString & ")"
                    Case 2
                        Return "Windows XP x64 / Server 2003 / Server 2003 R2" & Edition & " (" & Version.ToString & ")"
                End Select
            Case 6
                Dim OSEdition As String = String.Empty
                Dim Product As OS.Editions
                If OSVersionInfo.OSVersionInfoSize > 0 Then
                    ' GetProductInfo is given the version and service-pack numbers from the native
                    ' structure rather than from Version, and on success fills Product with a
                    ' product code.
                    If NativeMethods.GetProductInfo(OSVersionInfo.MajorVersion, OSVersionInfo.MinorVersion, OSVersionInfo.ServicePackMajor, OSVersionInfo.ServicePackMinor, Product) Then
                        ' The enum name with underscores turned into spaces becomes the edition,
                        ' so Home_Premium (&H3) gives " Home Premium". A code with no member
                        ' prints as its number, so &H30 gives " 48".
                        OSEdition = " " & Product.ToString.Replace("_"c, " "c)
                    End If
                End If
                Select Case Version.Version.Minor
                    Case 0
                        ' Only builds 6000 and 6001 of version 6.0 are named; any other build
                        ' returns Nothing.
                        Select Case Version.Version.Build
                            Case 6000
                                Return "Windows Vista" & OSEdition & " (" & Version.ToString & ")"
                            Case 6001
                                Return "Windows Server 2008" & OSEdition & " (" & Version.ToString & ")"
                        End Select
                    Case 1
                        Return "Windows 7 / Server 2008 R2" & OSEdition & " (" & Version.ToString & ")"
                    Case 2
                        Return "Windows 8 / Server 2012" & OSEdition & " (" & Version.ToString & ")"
                    Case 3
                        Return "Windows 8.1 / Server 2012 R2" & OSEdition & " (" & Version.ToString & ")"
                    Case 4
                        Return "Windows 10" & OSEdition & " (" & Version.ToString & ")"
                End Select
            Case 10
                Dim OSEdition As String = String.Empty
                Dim Product As OS.Editions
                If OSVersionInfo.OSVersionInfoSize > 0 Then
                    If NativeMethods.GetProductInfo(OSVersionInfo.MajorVersion, OSVersionInfo.MinorVersion, OSVersionInfo.ServicePackMajor, OSVersionInfo.ServicePackMinor, Product) Then
                        OSEdition = " " & Product.ToString.Replace("_"c, " "c)
                    End If
                End If
                ' Every major version 10 is reported as Windows 10, whatever its minor and build
                ' numbers.
                Return "Windows 10" & OSEdition & " (" & Version.ToString & ")"
        End Select
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns an empty string for Unknown, so ToString then shows the system name with nothing
    ''' after its space.
    ''' </summary>
    Private Function GetBitnessName() As String
        Select Case BitWidth
            Case OS.Bitness.Bit16
                Return "16 Bit"
            Case OS.Bitness.Bit32
                Return "32 Bit"
            Case OS.Bitness.Bit64
                Return "64 Bit"
            Case Else
                Return String.Empty
        End Select
    End Function
    ''' <summary>
    ''' DotNet is 0, so it is also the value Runtime keeps if it is never assigned.
    ''' </summary>
    Public Enum Runtimes As Integer
        DotNet = 0
        Mono
    End Enum
    ''' <summary>
    ''' Unknown is 0 and is the starting value before the name is classified.
    ''' </summary>
    Public Enum OperatingSystems As Integer
        Unknown = 0
        Windows
        ReactOS
        Linux
        MacOS
        Android
    End Enum
    ''' <summary>
    ''' Each value equals its bit count, so CInt(BitWidth) gives the width, or 0 when it is unknown.
    ''' </summary>
    Public Enum Bitness As Integer
        Unknown = 0
        Bit16 = 16
        Bit32 = 32
        Bit64 = 64
    End Enum
    ''' <summary>
    ''' The values are the product codes filled in by GetProductInfo, and the member names become
    ''' edition text through ToString, so renaming a member changes the output. Unlisted codes such
    ''' as &amp;H21 print as plain numbers.
    ''' </summary>
    Public Enum Editions As Integer
        Product_Undefined = &H0
        Product_Ultimate = &H1
        Home_Basic = &H2
        Home_Premium = &H3
        Enterprise = &H4
        Home_Basic_N = &H5
        Business = &H6
        Standard_Server = &H7
        DataCenter_Server = &H8
        SmallBusiness_Server = &H9
        Enterprise_Server = &HA
        Starter = &HB
        Datacenter_Server_Core = &HC
        Standard_Server_Core = &HD
        Enterprise_Server_Core = &HE
        Enterprise_Server_IA64 = &HF
        Business_N = &H10
        Web_Server = &H11
        Cluster_Server = &H12
        Home_Server = &H13
        Storage_Express_Server = &H14
        Storage_Standard_Server = &H15
        Storage_Workgroup_Server = &H16
        Storage_Enterprise_Server = &H17
        Server_for_SmallBusiness = &H18
        SmallBusiness_Server_Premium = &H19
        Home_Premium_N = &H1A
        Enterprise_N = &H1B
        Ultimate_N = &H1C
        Web_Server_Core = &H1D
        MediumBisiness_Server_Management = &H1E
        MediumBisiness_Server_Secutity = &H1F
        MediumBisiness_Server_Messaging = &H20
        Server_for_SmallBusiness_V = &H23
        Standard_Server_V = &H24
        Enterprise_Server_V = &H26
        Standard_Server_Core_V = &H28
        Enterprise_Server_Core_V = &H29
        HyperV = &H2A
    End Enum
End Module

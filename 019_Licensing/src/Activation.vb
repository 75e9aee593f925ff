' Derives a machine identifier and checks a licensee name and key against it. GetMachineId builds
' a 16-character value from a network adapter's physical address and stores the adapter's Id so
' later calls pick the same adapter. ResolveMachineId picks either that value or the first
' non-empty result of a WMI query, can prefix it with hex from the user name, and stores it in
' MachineId. ValidateLicense reads MachineId, so ResolveMachineId has to run first for the check
' to use a resolved value.
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Management
Imports System.Net.NetworkInformation
Imports System.Text

Module Activation
    ''' <summary>
    ''' Appended to the machine string in both key checks, so a key only matches when this suffix
    ''' matches too.
    ''' </summary>
    Friend KeySuffix As String = ""
    Friend RetryLimit As Integer = 10
    Friend MachineId As String = ""
    Friend LicensePath As String = ""
    Friend ProductCode As String = ""
    ''' <summary>
    ''' Holds the period decoded from the last key that passed IsKeyValid; zero or less means
    ''' ValidateLicense returned False.
    ''' </summary>
    Friend ValidationResult As Integer = 0
    Friend UseCachedId As Boolean = False

    Friend Function GetMachineId() As String
        Try
            Dim expectedId As String = ""
            Dim cad As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), ResourceStrings.GetString(778))
            If Not (Directory.Exists(cad)) Then
                Dim dir As DirectoryInfo = Directory.CreateDirectory(cad)
            End If
            cad = Path.Combine(cad, ResourceStrings.GetString(789))
            ' Only the first line of the file is used as the stored adapter Id.
            If (File.Exists(cad)) Then expectedId = File.ReadAllLines(cad)(0)
            Dim nic As NetworkInterface = Nothing
            If Not (String.IsNullOrEmpty(expectedId)) Then nic = Array.Find(NetworkInterface.GetAllNetworkInterfaces(), Function(candidate) candidate.Id.Equals(expectedId))

            ' Falls back to the first adapter with a non-empty physical address when there is no
            ' stored Id or that adapter is no longer present.
            If (nic Is Nothing) Then
                For Each n In NetworkInterface.GetAllNetworkInterfaces()
                    ' Device must have a physical address
                    If (n.GetPhysicalAddress() IsNot Nothing) Then
                        If Not (String.IsNullOrEmpty(n.GetPhysicalAddress().ToString())) Then
                            nic = n
                            Exit For
                        End If
                    End If
                Next
            End If

            If (nic IsNot Nothing) Then
                If (nic.GetPhysicalAddress() IsNot Nothing) Then
                    If Not (String.IsNullOrEmpty(nic.GetPhysicalAddress().ToString())) Then
                        ' The adapter Id is written only when nothing was stored, so the first
                        ' adapter chosen stays fixed for later runs.
                        If (String.IsNullOrEmpty(expectedId)) Then File.WriteAllText(cad, nic.Id)

                        Dim id As String = nic.GetPhysicalAddress().ToString()

                        ' Forces exactly 16 characters; for example a 12-character address gets
                        ' the first 4 characters of the padding string appended.
                        If (id.Length > 16) Then
                            id = id.Substring(0, 16)
                        ElseIf (id.Length < 16) Then
                            id &= ResourceStrings.GetString(804).Substring(0, 16 - id.Length)
                        End If

                        Return id
                    End If
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ResourceStrings.GetString(725) & ex.ToString())
        End Try

        ' Reached when no adapter qualifies or an exception was traced.
        Return Nothing
    End Function

    Friend Sub ResolveMachineId(ByVal includeUser As Boolean)
        Dim machineValue As String = ""

        Try
            If UseCachedId Then
                ' Exit Try skips the WMI branch; any exception in either branch is swallowed,
                ' leaving the fallback below.
                machineValue = GetMachineId() : Exit Try
            Else
                Dim query As String = ResourceStrings.GetString(837)
                Using searcher As New ManagementObjectSearcher(query)
                    Using results As ManagementObjectCollection = searcher.Get()
                        For Each item As ManagementObject In results
                            machineValue = item(ResourceStrings.GetString(916)).ToString

                            If (String.IsNullOrEmpty(machineValue) = False) Then
                                Exit For
                            End If
                        Next
                    End Using
                End Using
            End If
        Catch ex As Exception
        End Try

        If (String.IsNullOrEmpty(machineValue) = False) Then
            MachineId = machineValue
        Else
            MachineId = ResourceStrings.GetString(939)
        End If

        If (includeUser = True) Then
            Dim userName As String = Environment.UserName

            If Not (String.IsNullOrEmpty(userName)) Then
                Dim userBytes As Byte() = Encoding.ASCII.GetBytes(userName)
                Dim prefix As String = ""

                Dim index As Integer = 1
                ' Builds hex from the user name's bytes starting at the last one; for example
                ' "bob" gives "62", "6F", "62", so prefix becomes "626F62" and the loop stops when
                ' the bytes run out.
                While (prefix.Length <> 8)
                    If (userBytes.Length >= index) Then
                        prefix &= Hex(userBytes(userBytes.Length - index))
                    Else
                        Exit While
                    End If

                    index += 1
                End While

                ' The prefix replaces the same number of trailing characters, so MachineId keeps
                ' its length.
                MachineId = prefix & MachineId.Substring(0, MachineId.Length - prefix.Length)
            End If
        End If
    End Sub

    Private Function IsKeyValid(ByVal key As Object, ByRef licensee As Object, ByRef machine As String) As Boolean
        ' Returning Nothing from a Boolean function yields False, so empty decodes fail the check.
        Dim decoded As String = Base32Codec.Base32Dec(Base32Codec.RemoveDashes(CStr(key)))

        If (String.IsNullOrEmpty(decoded)) Then
            Return Nothing
        End If

        Dim hexKey As String = Base32Codec.BinStrToHexStr(decoded)

        If (String.IsNullOrEmpty(hexKey)) Then
            Return Nothing
        End If

        Return KeyHasher.VerifyKey(hexKey, licensee, machine & KeySuffix)
    End Function

    Private Function GetKeyPeriod(ByVal key As Object, ByRef licensee As Object, ByRef machine As String) As Integer
        Dim period As Integer

        Dim decoded As String = Base32Codec.Base32Dec(Base32Codec.RemoveDashes(CStr(key)))

        ' Only a 16-character decoded key yields a period; anything else gives 0, which
        ' ValidateLicense treats as invalid.
        If (Len(decoded) = 16) Then
            Dim hexKey As String = Base32Codec.BinStrToHexStr(decoded)
            period = KeyHasher.DecodeKeyValue(hexKey, licensee, machine & KeySuffix)
        Else
            period = 0
        End If

        Return period
    End Function

    Friend Function ValidateLicense(ByVal licenseeName As String, licenseKey As String) As Boolean
        If String.IsNullOrEmpty(licenseeName) Then Return Nothing
        If String.IsNullOrEmpty(licenseKey) Then Return Nothing

        Dim licensee As String = Trim(licenseeName)
        Dim machine As String = Trim(Activation.MachineId)
        Dim key As String = Trim(licenseKey)

        ' Both the key match and a positive period are required for True.
        If IsKeyValid(key, licensee, machine) Then
            ValidationResult = 0

            ValidationResult = GetKeyPeriod(key, licensee, machine)

            If (ValidationResult > 0) Then
                Return True
            End If
        End If

        Return False
    End Function

End Module

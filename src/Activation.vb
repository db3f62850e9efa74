Imports System.Data.Entity
Imports System.Security.Cryptography
Imports System.Security.Permissions
Imports System.ServiceModel
Partial Public Class Activation : Inherits FenvaRelBaseRespository : Implements IActivation
    ''' <summary>
    ''' Used only for role lookups: each guarded method passes the caller's identity name to
    ''' GetUserRoles and checks the returned roles before touching data.
    ''' </summary>
    Dim mrp As MainRepository = New MainRepository
    ''' <summary>
    ''' The attribute demands the "Super" role from the thread principal before the body runs, and
    ''' the body then checks the same role again through the repository, so a caller without the
    ''' role gets either a security exception or a False result.
    ''' </summary>
    <PrincipalPermission(SecurityAction.Demand, Role:="Super")>
    Public Function DeleteSerial(serialid As String) As Boolean Implements IActivation.DeleteSerial
        Dim userdetails = ServiceSecurityContext.Current.PrimaryIdentity
        Dim userrole = mrp.GetUserRoles(userdetails.Name)
        If userrole.Contains("Super") Then
            ' A serial that is already inactive is not matched, so deleting it twice returns True
            ' the first time and False the second.
            Dim deletedSerial = (From sr In MainFenvaRel.Serial Where sr.Id = serialid And sr.Active = True Select sr).FirstOrDefault
            If deletedSerial IsNot Nothing Then
                ' This is a soft delete: the row stays, but GetSerialBySerialNumber only matches
                ' active rows, so confirmSerial can no longer activate this serial.
                deletedSerial.Active = False
                MainFenvaRel.SaveChanges()
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
    <PrincipalPermission(SecurityAction.Demand, Role:="Super")>
    Public Function deleteserialactivation(graphid As String) As Boolean Implements IActivation.deleteserialactivation
        Dim userdetails = ServiceSecurityContext.Current.PrimaryIdentity
        Dim userrole = mrp.GetUserRoles(userdetails.Name)
        If userrole.Contains("Super") Then
            ' Only the active activation record is matched; the caller passes the UsedGraph Id,
            ' not the serial Id.
            Dim deletedActivation = (From gt In MainFenvaRel.UsedGraph Where gt.Id = graphid And gt.Active = True Select gt).FirstOrDefault
            If deletedActivation IsNot Nothing Then
                ' confirmSerial looks only at active UsedGraph records for a serial, so once this
                ' is False the next activation of the same serial creates a new record and takes
                ' the primary slot again.
                deletedActivation.Active = False
                MainFenvaRel.SaveChanges()
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
    <PrincipalPermission(SecurityAction.Demand, Role:="Super")>
    Public Function deleteserialsecondaryactivation(graphid As String) As Boolean Implements IActivation.deleteserialsecondaryactivation
        Dim userdetails = ServiceSecurityContext.Current.PrimaryIdentity
        Dim userrole = mrp.GetUserRoles(userdetails.Name)
        If userrole.Contains("Super") Then
            ' Only the active record is matched, so the secondary slot of an already deactivated
            ' record cannot be cleared here.
            Dim deletedActivation = (From gt In MainFenvaRel.UsedGraph Where gt.Id = graphid And gt.Active = True Select gt).FirstOrDefault
            If deletedActivation IsNot Nothing Then
                ' Setting SecActivatorGraph to an empty string is what makes confirmSerial treat
                ' the secondary slot as free, so the next new fingerprint for this serial fills
                ' it; the other secondary fields not listed here, such as the date, device flag
                ' and mode, keep their values until that happens.
                deletedActivation.SecActivatorGraph = ""
                deletedActivation.SecPhoneNumber = ""
                deletedActivation.SecSuppliedBuddyNumber = ""
                deletedActivation.SecComputerName = ""
                deletedActivation.SecExaminationName = ""
                MainFenvaRel.SaveChanges()
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
    <PrincipalPermission(SecurityAction.Demand, Role:="Super")>
    Public Function GetSerialDetail(serialnumber As String) As RalteVia.SerialData Implements IActivation.GetSerialDetail
        Dim userdetails = ServiceSecurityContext.Current.PrimaryIdentity
        Dim userrole = mrp.GetUserRoles(userdetails.Name)
        If userrole.Contains("Super") Then
            ' The supplied text is compared directly with the stored SerialText, with no
            ' encryption step and no Active filter, so an inactive serial can still be returned
            ' here.
            Dim serialToReturn = (From ssn In MainFenvaRel.Serial Where ssn.SerialText = serialnumber Select ssn).FirstOrDefault
            If serialToReturn IsNot Nothing Then
                Dim SerialToReturnInfo As SerialData = New SerialData
                SerialToReturnInfo.BatchNumber = serialToReturn.Batch
                SerialToReturnInfo.DateLoaded = serialToReturn.DateAdded
                SerialToReturnInfo.id = serialToReturn.Id
                SerialToReturnInfo.LicenseType = serialToReturn.LicenseType
                SerialToReturnInfo.Serial = serialToReturn.SerialText
                Return SerialToReturnInfo
            End If
            Return Nothing
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Matches only active serials, so a serial removed by DeleteSerial yields Nothing;
    ''' confirmSerial does not use this method, but GetListofUsedSerial does.
    ''' </summary>
    Public Function GetSeriaById(serialid As String) As Serial
        Return (From sr In MainFenvaRel.Serial Where sr.Active = True And sr.Id = serialid Select sr).FirstOrDefault
    End Function
    <PrincipalPermission(SecurityAction.Demand, Role:="Admin")>
    Public Function GetSerialUsageDetails(serialnumber As String) As SerialUsage Implements IActivation.GetSerialUsageDetails
        Dim userdetails = ServiceSecurityContext.Current.PrimaryIdentity
        Dim userrole = mrp.GetUserRoles(userdetails.Name)
        If userrole.Contains("Admin") Then
            ' Matches through the UsedGraph navigation to its Serial, with no Active filter on the
            ' usage record, so a deactivated activation can be the one returned when it comes
            ' first.
            Dim SerialUsed = (From ssn In MainFenvaRel.UsedGraph Where ssn.Serial.SerialText = serialnumber Select ssn).FirstOrDefault
            If SerialUsed IsNot Nothing Then
                Dim serialUsageDetail As SerialUsage = New SerialUsage
                ' License type comes from a second lookup through GetSerialDetail rather than from
                ' the navigation property on SerialUsed.
                serialUsageDetail.ActivationType = GetSerialDetail(serialnumber).LicenseType
                serialUsageDetail.BuddyUserPhoneNumber = SerialUsed.SecPhoneNumber
                serialUsageDetail.PrimaryActivationDate = SerialUsed.DateofPryActivation
                serialUsageDetail.PrimaryComputerName = SerialUsed.PryComputerName
                serialUsageDetail.PrimaryUserPhoneNumber = SerialUsed.PryPhoneNumber
                serialUsageDetail.pryFingerPrint = SerialUsed.PryActivatorGraph
                ' The device flag is reported as a label: True gives the device label, False gives
                ' "Computer"; the same mapping is used for the secondary slot below and in
                ' GetListofUsedSerial.
                If SerialUsed.IsPryDevice Then
                    serialUsageDetail.pryDeviceType = "WelvobexDevice"
                Else
                    serialUsageDetail.pryDeviceType = "Computer"
                End If
                serialUsageDetail.PryActivationMode = SerialUsed.PryActivationMode
                serialUsageDetail.SecComputerName = SerialUsed.SecComputerName
                serialUsageDetail.SecctivationDate = SerialUsed.DateofSecondActivation

                If SerialUsed.IsSecDevice = True Then
                    serialUsageDetail.SecDeviceType = "WelvobexDevice"
                Else
                    serialUsageDetail.SecDeviceType = "Computer"
                End If
                serialUsageDetail.SecFingerPrint = SerialUsed.SecActivatorGraph
                serialUsageDetail.SecSuppliedBuddyNumber = SerialUsed.SecSuppliedBuddyNumber
                serialUsageDetail.SecUserPhoneNumber = SerialUsed.SecPhoneNumber
                serialUsageDetail.Serial = serialnumber
                serialUsageDetail.Serialid = SerialUsed.Id
                Return serialUsageDetail
            End If
            Return Nothing
        Else
            Return Nothing
        End If
    End Function
    <PrincipalPermission(SecurityAction.Demand, Role:="Super")>
    Public Function LoadSerial(serial As String, batch As String, licenseType As String) As Boolean Implements IActivation.LoadSerial
        Dim userdetails = ServiceSecurityContext.Current.PrimaryIdentity
        Dim userrole = mrp.GetUserRoles(userdetails.Name)

        If userrole.Contains("Super") Then
            ' The serial is stored only in its encrypted form, so every lookup by number must
            ' encrypt first, as confirmSerial does; each call adds a new row with a fresh GUID
            ' string Id and the loading user's name.
            Dim newSerial = New Serial With {.Active = True, .Addedbyusername = userdetails.Name, .Batch = batch, .DateAdded = Now, .SerialText = Helper.EncryptSerial(serial), .Id = Guid.NewGuid.ToString, .LicenseType = licenseType}
            MainFenvaRel.Serial.Add(newSerial)
            MainFenvaRel.SaveChanges()
            Return True
        Else
            Return False
        End If
    End Function
    <PrincipalPermission(SecurityAction.Demand, Role:="Super")>
    Public Function GetListofLoadedSerial() As List(Of SerialData) Implements IActivation.GetListofLoadedSerial
        Dim listofSerials As List(Of SerialData)
        Dim userdetails = ServiceSecurityContext.Current.PrimaryIdentity
        Dim userrole = mrp.GetUserRoles(userdetails.Name)

        If userrole.Contains("Super") = True Then
            ' Only active serials are listed; a soft-deleted serial drops out of this list but its
            ' row remains.
            Dim LoadedSerial = (From sr In MainFenvaRel.Serial Where sr.Active = True Select sr).ToList
            If LoadedSerial IsNot Nothing Then
                listofSerials = New List(Of SerialData)
                For Each loaded In LoadedSerial
                    Dim newserial = New SerialData
                    newserial.BatchNumber = loaded.Batch
                    newserial.DateLoaded = loaded.DateAdded
                    newserial.id = loaded.Id
                    newserial.LicenseType = loaded.LicenseType
                    ' Stored text is decrypted before it is returned, so this list shows the
                    ' serials as they were supplied to LoadSerial.
                    newserial.Serial = Helper.DecryptSerial(loaded.SerialText)
                    listofSerials.Add(newserial)
                Next
                Return listofSerials
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' No role is demanded here, and every UsedGraph record is listed, active or not, each mapped
    ''' with the same field rules as GetSerialUsageDetails.
    ''' </summary>
    Public Function GetListofUsedSerial() As List(Of SerialUsage) Implements IActivation.GetListofUsedSerial
        Dim listofSerials As List(Of SerialUsage)
        Dim LoadedSerialuse = (From ssn In MainFenvaRel.UsedGraph Select ssn).ToList
        If LoadedSerialuse IsNot Nothing Then
            listofSerials = New List(Of SerialUsage)
            For Each SerialUsed In LoadedSerialuse
                Dim serialUsageDetail As SerialUsage = New SerialUsage()
                ' Each record costs extra queries: GetSeriaById is called here and again below for
                ' the serial text, and it matches only active serials.
                serialUsageDetail.ActivationType = GetSeriaById(SerialUsed.Serial.Id).LicenseType
                serialUsageDetail.BuddyUserPhoneNumber = SerialUsed.SecPhoneNumber
                serialUsageDetail.PrimaryActivationDate = SerialUsed.DateofPryActivation
                serialUsageDetail.PrimaryComputerName = SerialUsed.PryComputerName
                serialUsageDetail.PrimaryUserPhoneNumber = SerialUsed.PryPhoneNumber
                serialUsageDetail.pryFingerPrint = SerialUsed.PryActivatorGraph
                If SerialUsed.IsPryDevice Then
                    serialUsageDetail.pryDeviceType = "WelvobexDevice"
                Else
                    serialUsageDetail.pryDeviceType = "Computer"
                End If
                serialUsageDetail.PryActivationMode = SerialUsed.PryActivationMode
                serialUsageDetail.SecComputerName = SerialUsed.SecComputerName
                serialUsageDetail.SecctivationDate = SerialUsed.DateofSecondActivation
                If SerialUsed.IsSecDevice = True Then
                    serialUsageDetail.SecDeviceType = "WelvobexDevice"
                Else
                    serialUsageDetail.SecDeviceType = "Computer"
                End If
                serialUsageDetail.SecFingerPrint = SerialUsed.SecActivatorGraph
                serialUsageDetail.SecSuppliedBuddyNumber = SerialUsed.SecSuppliedBuddyNumber
                serialUsageDetail.SecUserPhoneNumber = SerialUsed.SecPhoneNumber
                ' The serial is decrypted from the stored text, so the list shows each serial as
                ' it was supplied to LoadSerial.
                serialUsageDetail.Serial = Helper.DecryptSerial(GetSeriaById(SerialUsed.Serial.Id).SerialText)
                serialUsageDetail.Serialid = SerialUsed.Id
                listofSerials.Add(serialUsageDetail)
            Next
            Return listofSerials
        Else
            Return New List(Of SerialUsage)
        End If
    End Function
    <PrincipalPermission(SecurityAction.Demand, Role:="Super")>
    Public Function GetLoadedSerialByBatch(BatchNo As String) As List(Of SerialData) Implements IActivation.GetLoadedSerialByBatch
        Dim listofSerials As List(Of SerialData)
        Dim userdetails = ServiceSecurityContext.Current.PrimaryIdentity
        Dim userrole = mrp.GetUserRoles(userdetails.Name)

        If userrole.Contains("Super") = True Then
            ' Filters on both Active and an exact batch match; an unknown batch gives an empty
            ' list.
            Dim LoadedSerial = (From sr In MainFenvaRel.Serial Where sr.Active = True And sr.Batch = BatchNo Select sr).ToList
            If LoadedSerial IsNot Nothing Then
                listofSerials = New List(Of SerialData)
                For Each loaded In LoadedSerial
                    Dim newserial = New SerialData
                    newserial.BatchNumber = loaded.Batch
                    newserial.DateLoaded = loaded.DateAdded
                    newserial.id = loaded.Id
                    newserial.LicenseType = loaded.LicenseType
                    newserial.Serial = loaded.SerialText
                    listofSerials.Add(newserial)
                Next
                Return listofSerials
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function
    Private Function GetSerialBySerialNumber(serialno As String) As Serial
        ' Expects the already encrypted serial text, which is how confirmSerial calls it, and
        ' ignores soft-deleted serials.
        Return (From sr In MainFenvaRel.Serial Where sr.Active = True And sr.SerialText = serialno Select sr).FirstOrDefault
    End Function
    ''' <summary>
    ''' Produces the token confirmSerial returns on success: the MD5 of the fingerprint, rendered by
    ''' GetHexString.
    ''' </summary>
    Public Function GetHash(s As String) As String
        Dim ResultProvider As MD5 = New MD5CryptoServiceProvider
        ' ASCII encoding turns any character outside the ASCII range into '?', so fingerprints
        ' that differ only in such characters hash alike.
        Dim TextToHash As Byte() = (New System.Text.ASCIIEncoding).GetBytes(s)
        Return GetHexString(ResultProvider.ComputeHash(TextToHash))
    End Function
    ''' <summary>
    ''' Builds uppercase hex two characters per byte, inserting a dash after every second byte
    ''' except the last; a 16-byte MD5 gives 32 hex characters in 8 groups of 4 with 7 dashes, 39
    ''' characters in all.
    ''' </summary>
    Private Shared Function GetHexString(bt() As Byte) As String
        Dim s As String = String.Empty

        For i As Integer = 0 To bt.Length - 1
            Dim n As Integer = bt(i)
            Dim n1 As Integer = n And 15
            ' The high nibble is written first; for a byte of 171 (0xAB), n2 is 10 and n1 is 11,
            ' giving "AB".
            Dim n2 As Integer = n >> 4 And 15

            If n2 > 9 Then
                ' Values 10 to 15 map to 'A' to 'F' by offsetting from the code of 'A'; 0 to 9 are
                ' written as digits.
                s += ChrW(n2 - 10 + AscW("A"c))
            Else
                s += n2.ToString()
            End If

            If n1 > 9 Then
                s += ChrW(n1 - 10 + AscW("A"c))
            Else
                s += n1.ToString()
            End If

            ' And here evaluates both sides, so both tests run every time; a dash is written only
            ' when i+1 is even and not the final byte, e.g. after bytes 2, 4 and so on up to 14 of
            ' 16.
            If (i + 1) <> bt.Length And (i + 1) Mod 2 = 0 Then
                s += "-"
            End If
        Next

        Return s
    End Function
    ''' <summary>
    ''' Saves immediately with its own SaveChanges, so a failed attempt is recorded even though
    ''' confirmSerial stored nothing else.
    ''' </summary>
    Private Sub WriteUnsucessfulActivations(SuppliedSerials As String, IsRemote As Boolean, IPAddress As String, computername As String, graph As String)
        Dim newfailure As New FailedGraph
        newfailure.ComputerName = computername
        newfailure.DateAdded = Now
        newfailure.Graph = graph
        newfailure.Id = Guid.NewGuid.ToString
        newfailure.IPAddress = IPAddress
        newfailure.IsRemote = IsRemote
        newfailure.SuppliedSerial = SuppliedSerials
        MainFenvaRel.FailedGraph.Add(newfailure)
        MainFenvaRel.SaveChanges()
    End Sub
    Public Function GetNumberofLoadedSerialsLoaded() As Integer Implements IActivation.GetNumberofLoadedSerialsLoaded
        ' Counts every active serial, whether or not it has been activated.
        Dim nm = (From nn In MainFenvaRel.Serial Where nn.Active = True Select nn).Count
        Return nm
    End Function
    Public Function GetNumberofSuccesfulActivationsToday() As Integer Implements IActivation.GetNumberofSuccesfulActivationsToday
        Dim today = Now.Date
        Dim startofDay = today.Date
        ' The window runs from local midnight up to, but not including, the next midnight; a call
        ' at 15:30 counts entries from 00:00 that day until just before 00:00 the next.
        Dim endofDay = today.AddHours(24)
        ' A record counts once if either its primary or its secondary activation falls in the
        ' window, even if both do, and the Active flag is not checked.
        Dim nm = (From nn In MainFenvaRel.UsedGraph Where ((nn.DateofPryActivation >= startofDay And nn.DateofPryActivation < endofDay) Or (CDate(nn.DateofSecondActivation) >= startofDay And CDate(nn.DateofSecondActivation) < endofDay)) Select nn).Count
        Return nm
    End Function
    Public Function GetNumberofSuccessfulActivations() As Integer Implements IActivation.GetNumberofSuccessfulActivations
        ' Counts active activation records, one per record, so a serial with both slots filled
        ' still counts as one.
        Dim nm = (From nn In MainFenvaRel.UsedGraph Where nn.Active = True Select nn).Count
        Return nm
    End Function
    Public Function GetNumberofUnsuccesfulActivations() As Integer Implements IActivation.GetNumberofUnsuccesfulActivations
        ' Counts every failed attempt ever recorded, with no date or Active filter.
        Dim nm = (From nn In MainFenvaRel.FailedGraph Select nn).Count
        Return nm
    End Function
    Public Function GetNumberofUnsucessfulToday() As Integer Implements IActivation.GetNumberofUnsucessfulToday
        Dim today = Now.Date
        Dim startofDay = today.Date
        Dim endofDay = today.AddHours(24)
        Dim nm = (From nn In MainFenvaRel.FailedGraph Where nn.DateAdded >= startofDay And nn.DateAdded < endofDay Select nn).Count
        Return nm
    End Function
    ''' <summary>
    ''' Returns the fingerprint hash on success and an empty string on any failure, after logging
    ''' that failure.
    ''' </summary>
    Public Function confirmSerial(serial As String, fingerprint As String, WelvobexBuddyPhoneNo As String, computername As String, Phonenumber As String, examinationname As String, isyatadevice As Boolean, ActivationMode As String) As String Implements IActivation.confirmSerial
        ' The plain serial is encrypted before lookup, so matching depends on EncryptSerial giving
        ' the same output it gave when LoadSerial stored the serial.
        Dim serialToActivate = GetSerialBySerialNumber(Helper.EncryptSerial(serial))
        If serialToActivate IsNot Nothing Then
            ' At most one active activation record per serial is used; FirstOrDefault picks the
            ' first if more exist.
            Dim activation = (From gt In serialToActivate.UsedGraph Where gt.Active = True Select gt).FirstOrDefault
            If activation Is Nothing Then
                ' First activation of a serial: a new record is created with the primary slot
                ' filled and the secondary slot left unset.
                activation = New UsedGraph With {.Id = Guid.NewGuid.ToString, .SerialID = serialToActivate.Id, .Active = True, .PryActivatorGraph = fingerprint, .PryPhoneNumber = Phonenumber, .PrySuppliedBuddyNumber = WelvobexBuddyPhoneNo, .PryComputerName = computername, .PryExaminationName = examinationname, .IsPryDevice = isyatadevice, .PryActivationMode = ActivationMode, .DateofPryActivation = Now}
                MainFenvaRel.UsedGraph.Add(activation)
                MainFenvaRel.SaveChanges()
                Return GetHash(fingerprint)
            ElseIf activation.PryActivatorGraph = fingerprint Or activation.SecActivatorGraph = fingerprint Then
                Return GetHash(fingerprint)
            ElseIf activation.SecActivatorGraph = "" Then
                activation.SecActivatorGraph = fingerprint
                activation.SecPhoneNumber = Phonenumber
                activation.SecSuppliedBuddyNumber = WelvobexBuddyPhoneNo
                activation.SecComputerName = computername
                activation.SecExaminationName = examinationname
                activation.IsSecDevice = isyatadevice
                activation.SecActivationMode = ActivationMode
                activation.DateofSecondActivation = Now
                MainFenvaRel.SaveChanges()
                Return GetHash(fingerprint)
            End If
        End If
        ' Reaching here means an unknown or inactive serial, or both slots held by other
        ' fingerprints; the caller's address is read from the WCF endpoint property.
        Dim caller = CType(OperationContext.Current.IncomingMessageProperties(Channels.RemoteEndpointMessageProperty.Name), Channels.RemoteEndpointMessageProperty).Address
        ' IsRemote is True unless the address is loopback, and IPAddress.Parse throws if the
        ' address text cannot be parsed; the raw serial as supplied is logged, not its encrypted
        ' form.
        WriteUnsucessfulActivations(serial, Not Net.IPAddress.IsLoopback(Net.IPAddress.Parse(caller)), caller, computername, fingerprint)
        Return ""
    End Function
    Public Function confirmSerialSmS(fingerprint As String, PhoneNo As String) As Boolean Implements IActivation.confirmSerialSmS
        ' A match needs the fingerprint and the phone number from the same slot, primary or
        ' secondary, on an active record; a primary fingerprint paired with the secondary phone
        ' number does not match.
        Dim activated = (From gt In MainFenvaRel.UsedGraph Where gt.Active = True And ((gt.PryActivatorGraph = fingerprint And gt.PryPhoneNumber = PhoneNo) Or (gt.SecActivatorGraph = fingerprint And gt.SecPhoneNumber = PhoneNo)) Select gt).FirstOrDefault
        Return activated IsNot Nothing
    End Function
End Class

''' <summary>
''' Drives the Activation service end to end through real clients on the shared Services fixture,
''' then checks the replies and, at times, the rows in the entity context. Every serial, batch and
''' fingerprint is made fresh with UniqueName, so tests can share one database; counters are checked
''' as increases over a snapshot taken first. The helpers build each step from the last: a serial is
''' loaded, activated with a phone derived from its fingerprint, and compared with the code
''' Activation.GetHash gives for that fingerprint. Usage lookups go by the encrypted serial.
''' </summary>
<Collection("Services")>
Public Class ActivationTests
    ''' <summary>
    ''' Loads a serial with licence type Full and asserts it was accepted; with no batch given it
    ''' gets a batch of its own.
    ''' </summary>
    Private Shared Function LoadNew(Optional batch As String = Nothing) As String
        Dim serial = UniqueName("SER-")
        Assert.True(ActivationClient().LoadSerial(serial, If(batch, UniqueName("batch")), "Full"))
        Return serial
    End Function

    ''' <summary>
    ''' Fingerprint machine-1 gives phone 0700-machine-1, so confirmSerialSmS checks can rebuild
    ''' each activation's phone.
    ''' </summary>
    Private Shared Function PhoneOf(fingerprint As String) As String
        Return "0700-" & fingerprint
    End Function

    ''' <summary>
    ''' Returns the activation code, or an empty string when refused; device True is recorded as
    ''' WelvobexDevice and False as Computer, per the usage test.
    ''' </summary>
    Private Shared Function Activate(serial As String, fingerprint As String, Optional device As Boolean = False) As String
        Return ActivationClient().confirmSerial(serial, fingerprint, "0800-buddy", "PC-" & fingerprint, PhoneOf(fingerprint), "exam", device, "Online")
    End Function

    ''' <summary>
    ''' Expected code is computed in process with the same GetHash the service uses, rather than
    ''' hard-coded.
    ''' </summary>
    Private Shared Function CodeFor(fingerprint As String) As String
        Return New Activation().GetHash(fingerprint)
    End Function

    ''' <summary>
    ''' The fixed key and IV make EncryptSerial of the plain serial equal the stored text, which is
    ''' the lookup key.
    ''' </summary>
    Private Shared Function Usage(serial As String) As SerialUsage
        Return ActivationClient().GetSerialUsageDetails(Helper.EncryptSerial(serial))
    End Function

    <Fact>
    Public Sub LoadSerialStoresItEncryptedUnderItsBatch()
        Dim batch = UniqueName("batch")
        Dim serials = {LoadNew(batch), LoadNew(batch)}
        Dim stored = ActivationClient().GetLoadedSerialByBatch(batch)
        ' Both sides are ordered, since the service need not return the batch in load order.
        Assert.Equal(serials.Select(AddressOf Helper.EncryptSerial).OrderBy(Function(s) s), stored.Select(Function(s) s.Serial).OrderBy(Function(s) s))
        ' No stored value equals a plain serial, so nothing is kept unencrypted.
        Assert.DoesNotContain(stored, Function(s) serials.Contains(s.Serial))
        ' A 40000-character text checks the round trip far beyond serial length.
        Dim longText = New String("x"c, 40000)
        Assert.Equal(longText, Helper.DecryptSerial(Helper.EncryptSerial(longText)))
    End Sub

    <Fact>
    Public Sub GetListofLoadedSerialGivesThePlainSerial()
        Dim serial = LoadNew()
        ' This listing gives serials decrypted, unlike GetLoadedSerialByBatch.
        Assert.Contains(ActivationClient().GetListofLoadedSerial(), Function(s) s.Serial = serial)
    End Sub

    <Fact>
    Public Sub GetSerialDetailDescribesTheStoredSerial()
        Dim batch = UniqueName("batch")
        LoadNew(batch)
        Dim stored = ActivationClient().GetLoadedSerialByBatch(batch).Single
        ' GetSerialDetail takes the stored encrypted text, not the plain serial.
        Dim detail = ActivationClient().GetSerialDetail(stored.Serial)
        Assert.Equal({stored.id, batch, "Full"}, {detail.id, detail.BatchNumber, detail.LicenseType})
        Assert.Equal(stored.DateLoaded, detail.DateLoaded)
    End Sub

    <Fact>
    Public Sub ConfirmSerialActivatesTwoMachinesAndRecordsFailures()
        Dim serial = LoadNew()
        Dim unknown = UniqueName("SER-")
        ' Snapshot first, since other tests add failures too; only the rise of 2 is checked.
        Dim failures = ActivationClient().GetNumberofUnsuccesfulActivations()
        ' Repeating machine-1 returns the same code without taking a place, machine-2 fills the
        ' second place, and machine-3 finds the serial full.
        Assert.Equal(CodeFor("machine-1"), Activate(serial, "machine-1"))
        Assert.Equal(CodeFor("machine-1"), Activate(serial, "machine-1"))
        Assert.Equal(CodeFor("machine-2"), Activate(serial, "machine-2"))
        Assert.Equal("", Activate(serial, "machine-3"))
        ' An unloaded serial is refused; with machine-3 these are the two counted failures.
        Assert.Equal("", Activate(unknown, "machine-1"))
        Assert.Equal(failures + 2, ActivationClient().GetNumberofUnsuccesfulActivations())
        Using entities As New FenvaRelGraphEntities
            Dim failure = entities.FailedGraph.Single(Function(f) f.SuppliedSerial = unknown)
            Assert.Equal({"127.0.0.1", "PC-machine-1", "machine-1"}, {failure.IPAddress, failure.ComputerName, failure.Graph})
            Assert.False(failure.IsRemote)
        End Using
    End Sub

    <Fact>
    Public Sub ConfirmSerialSmSKnowsEachActivationsPhone()
        Dim serial = LoadNew()
        Dim first = UniqueName("fp")
        Dim second = UniqueName("fp")
        Activate(serial, first)
        Activate(serial, second)
        Assert.True(ActivationClient().confirmSerialSmS(first, PhoneOf(first)))
        Assert.True(ActivationClient().confirmSerialSmS(second, PhoneOf(second)))
        ' A fingerprint paired with another activation's phone is refused.
        Assert.False(ActivationClient().confirmSerialSmS(first, PhoneOf(second)))
    End Sub

    <Fact>
    Public Sub GetSerialUsageDetailsGivesBothActivations()
        Dim serial = LoadNew()
        Dim first = UniqueName("fp")
        Activate(serial, first, True)
        Dim details = Usage(serial)
        Assert.Equal({first, "WelvobexDevice", "Full"}, {details.pryFingerPrint, details.pryDeviceType, details.ActivationType})
        ' No second activation yet, so the nullable date is still Nothing.
        Assert.Null(details.SecctivationDate)
        Dim second = UniqueName("fp")
        Activate(serial, second)
        details = Usage(serial)
        Assert.Equal({second, "Computer", PhoneOf(second)}, {details.SecFingerPrint, details.SecDeviceType, details.SecUserPhoneNumber})
        Assert.NotNull(details.SecctivationDate)
    End Sub

    <Fact>
    Public Sub GetListofUsedSerialGivesThePlainSerial()
        Dim serial = LoadNew()
        Dim fingerprint = UniqueName("fp")
        Activate(serial, fingerprint)
        Assert.Contains(ActivationClient().GetListofUsedSerial(), Function(u) u.Serial = serial And u.pryFingerPrint = fingerprint)
    End Sub

    <Fact>
    Public Sub DeletedSerialIsNoLongerListedOrActivated()
        Dim serial = LoadNew()
        ' Id comes from the listing, as LoadSerial returns only a Boolean.
        Dim id = ActivationClient().GetListofLoadedSerial().Single(Function(s) s.Serial = serial).id
        Assert.True(ActivationClient().DeleteSerial(id))
        Assert.DoesNotContain(ActivationClient().GetListofLoadedSerial(), Function(s) s.id = id)
        Assert.Equal("", Activate(serial, UniqueName("fp")))
        ' Deleting the same id again reports False.
        Assert.False(ActivationClient().DeleteSerial(id))
    End Sub

    <Fact>
    Public Sub DeletedActivationLetsTheSerialBeActivatedAfresh()
        Dim serial = LoadNew()
        Dim first = UniqueName("fp")
        Activate(serial, first)
        Activate(serial, UniqueName("fp"))
        ' Afterwards the first fingerprint's phone no longer confirms and a new machine can
        ' activate.
        Assert.True(ActivationClient().deleteserialactivation(Usage(serial).Serialid))
        Assert.False(ActivationClient().confirmSerialSmS(first, PhoneOf(first)))
        Dim third = UniqueName("fp")
        Assert.Equal(CodeFor(third), Activate(serial, third))
    End Sub

    <Fact>
    Public Sub DeletedSecondActivationFreesItsPlace()
        Dim serial = LoadNew()
        Dim second = UniqueName("fp")
        Activate(serial, UniqueName("fp"))
        Activate(serial, second)
        ' Only the second place frees: a new machine takes it, so the removed fingerprint then
        ' finds the serial full.
        Assert.True(ActivationClient().deleteserialsecondaryactivation(Usage(serial).Serialid))
        Dim third = UniqueName("fp")
        Assert.Equal(CodeFor(third), Activate(serial, third))
        Assert.Equal("", Activate(serial, second))
    End Sub

    <Fact>
    Public Sub ReportsCountLoadsActivationsAndFailures()
        Dim before = Counts()
        Activate(LoadNew(), UniqueName("fp"))
        ' Unloaded serial adds one failure to the total and to today's count.
        Activate(UniqueName("SER-"), UniqueName("fp"))
        ' All five counters rise by exactly one.
        Assert.Equal(before.Select(Function(count) count + 1), Counts())
    End Sub

    ''' <summary>
    ''' Order matters, as results are compared position by position with the snapshot.
    ''' </summary>
    Private Shared Function Counts() As Integer()
        Dim service = ActivationClient()
        Return {service.GetNumberofLoadedSerialsLoaded(), service.GetNumberofSuccessfulActivations(), service.GetNumberofSuccesfulActivationsToday(), service.GetNumberofUnsuccesfulActivations(), service.GetNumberofUnsucessfulToday()}
    End Function

    <Fact>
    Public Sub LoadSerialRefusesAUserWithoutSuper()
        Dim user = NewUser(NormalUserRole)
        Dim batch = UniqueName("batch")
        Assert.ThrowsAny(Of FaultException)(Function() ActivationClient(user.Name, Password).LoadSerial(UniqueName("SER-"), batch, "Full"))
        ' Batch stays empty, so the refusal came before anything was stored.
        Assert.Empty(ActivationClient().GetLoadedSerialByBatch(batch))
    End Sub
End Class

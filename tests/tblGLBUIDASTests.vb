''' <summary>
''' The jobs of tblGLBUIDAS against the Btrieve stand-in, each on a fresh copy of the empty
''' GLBUIDAS.LXD in a new temporary folder.
''' </summary>
Public Class tblGLBUIDASTests
  Implements IDisposable
  ''' <summary>
  ''' The field initializer runs before New, so the folder already exists when the constructor
  ''' copies the file into it.
  ''' </summary>
  Private ReadOnly sFolder As String = IO.Directory.CreateTempSubdirectory().FullName

  Public Sub New()
    File.Copy(Path.Combine(AppContext.BaseDirectory, "GLBUIDAS.LXD"),
              Path.Combine(sFolder, "GLBUIDAS.LXD"))
  End Sub
  Public Sub Dispose() Implements IDisposable.Dispose
    IO.Directory.Delete(sFolder, True)
  End Sub

  ''' <summary>
  ''' Asserting status 0 here makes a failed open stop the test at this point, rather than at some
  ''' later call.
  ''' </summary>
  Private Function OpenTable(Optional ByVal Mode As OpenModes = OpenModes.Normal) As tblGLBUIDAS
    Dim oTable As New tblGLBUIDAS(sFolder)
    Assert.Equal(0S, oTable.btrOpen(Mode))
    Return oTable
  End Function
  ''' <summary>Inserts a record with a new UID and the given source table and state.</summary>
  Private Function Insert(ByVal oTable As tblGLBUIDAS, ByVal sTable As String,
                          Optional ByVal iState As Int16 = 0) As Guid
    oTable.Fields = New FieldsClass With {.fldSourceDomainUid = "DOMAIN",
                                          .fldSourcePointerTable = sTable,
                                          .fldUID = Guid.NewGuid, .fldStateCd = iState}
    ' Reading fldUID afterwards returns the Guid assigned to Fields above, so callers can look the
    ' record up again by UID.
    Assert.Equal(0S, oTable.btrInsert(KeyName.NoCurrencyChange))
    Return oTable.fldUID
  End Function
  Private Function ReadByUid(ByVal oTable As tblGLBUIDAS, ByVal gUid As Guid,
                             Optional ByVal Lock_Bias As RecordLocks = RecordLocks.NoRecordLock) As Int16
    ' This overwrites Idx0's only segment, so any Idx0 key the caller set earlier is lost.
    oTable.Keys.Idx0.sgm00_UID = gUid
    Return oTable.btrGetEqual(KeyName.Idx0, Lock_Bias)
  End Function

  <Fact>
  Public Sub OpenAndClose()
    Dim oTable As tblGLBUIDAS = OpenTable()
    Assert.Equal(0S, oTable.btrClose())
    ' After btrClose, the same object gets status 3 when it steps. Opening in a missing folder
    ' gives 12, and a read-only open refuses an insert with 46.
    Assert.Equal(3S, oTable.btrStepFirst())
    Assert.Equal(12S, New tblGLBUIDAS(Path.Combine(sFolder, "none")).btrOpen(OpenModes.Normal))
    oTable = OpenTable(OpenModes.Read_Only)
    Assert.Equal(46S, oTable.btrInsert(KeyName.Idx0))
    oTable.btrClose()
    ' The exclusive table is never closed. The following open returns 85 only because that
    ' exclusive handle is still open.
    OpenTable(OpenModes.Exclusive)
    Assert.Equal(85S, New tblGLBUIDAS(sFolder).btrOpen(OpenModes.Normal))
  End Sub

  <Fact>
  Public Sub InsertAndReadByKey()
    Dim oTable As tblGLBUIDAS = OpenTable()
    ' The values sit at the edges of their fields. Forty characters fill a 41-byte string segment
    ' up to its terminating zero, while Int64.MaxValue - 7 and -42 exercise both signs of the
    ' 8-byte ids.
    Dim oWritten As New FieldsClass With {
      .fldSourceDomainUid = New String("d"c, 40), .fldSourcePointerTable = "SRCTABLE",
      .fldSourcePointerCd = "SRCCD", .fldSourcePointerId = Int64.MaxValue - 7,
      .fldOwnerDomainUid = "OWNERDOMAIN", .fldOwnerPointerTable = "OWNTABLE",
      .fldOwnerPointerCd = "OWNCD", .fldOwnerPointerId = -42, .fldUID = Guid.NewGuid,
      .fldStateCd = -3, .fldRemark = New String("r"c, 100),
      .fldParamNumber = 123456789, .fldDummy200 = New String("x"c, 200)}
    oTable.Fields = oWritten
    ' Each segment sgmNN_Name of a key holds the record's fldName.
    Dim AssertKeyHoldsRecord =
      Sub(eKey As KeyName)
        ' Keys' property is found from the enum's name, and the six-character prefix is then
        ' stripped from each segment name. For example, sgm03_SourcePointerId becomes
        ' fldSourcePointerId on oWritten. This depends on the enum names, the Keys properties and
        ' the segment names all following that pattern.
        Dim oKey As Object = CallByName(oTable.Keys, eKey.ToString, CallType.Get)
        For Each oSegment In oKey.GetType.GetProperties
          Assert.Equal(CallByName(oWritten, "fld" & oSegment.Name.Substring(6), CallType.Get),
                       oSegment.GetValue(oKey))
        Next
      End Sub
    Assert.Equal(0S, oTable.btrInsert(KeyName.Idx2))
    AssertKeyHoldsRecord(KeyName.Idx2)
    ' Inserting the same record again gives status 5.
    Assert.Equal(5S, oTable.btrInsert(KeyName.Idx0))

    oTable.Fields = New FieldsClass
    Assert.Equal(0S, ReadByUid(oTable, oWritten.fldUID))
    Assert.Equivalent(oWritten, oTable.Fields, strict:=True)
    ' A UID that was never inserted gives status 4, and the next line shows that Fields still
    ' holds the record read before.
    Assert.Equal(4S, ReadByUid(oTable, Guid.NewGuid))
    Assert.Equivalent(oWritten, oTable.Fields, strict:=True)

    ' Every key read into Keys holds the record, and finds it again.
    For eKey As KeyName = KeyName.Idx0 To KeyName.Idx7
      Assert.Equal(0S, oTable.btrGetLast(eKey))
      AssertKeyHoldsRecord(eKey)
      oTable.Fields = New FieldsClass
      Assert.Equal(0S, oTable.btrGetEqual(eKey))
      Assert.Equal(oWritten.fldUID, oTable.fldUID)
    Next
    ' A key string longer than its field is cut as the record's field is, and still finds it.
    oTable.Keys.Idx2.sgm00_SourceDomainUid &= "longer"
    oTable.Fields = New FieldsClass
    Assert.Equal(0S, oTable.btrGetEqual(KeyName.Idx2))
    Assert.Equal(oWritten.fldUID, oTable.fldUID)
  End Sub

  <Fact>
  Public Sub Update()
    Dim oTable As tblGLBUIDAS = OpenTable()
    Dim gUid As Guid = Insert(oTable, "T", 1)
    Assert.Equal(0S, ReadByUid(oTable, gUid))
    oTable.fldRemark = "changed"
    oTable.fldStateCd = 7
    ' The update goes through Idx1, and Keys.Idx1 then holds the new state 7. Because of that, the
    ' btrGetEqual that follows finds the changed record.
    Assert.Equal(0S, oTable.btrUpdate(KeyName.Idx1))
    Assert.Equal(7S, oTable.Keys.Idx1.sgm00_StateCd)
    oTable.Fields = New FieldsClass
    Assert.Equal(0S, oTable.btrGetEqual(KeyName.Idx1))
    Assert.Equal({"changed", "7"}, {oTable.fldRemark, oTable.fldStateCd.ToString})
    ' A second handle that has read nothing gets status 8 when it updates.
    Assert.Equal(8S, OpenTable().btrUpdate(KeyName.Idx0))
  End Sub

  <Fact>
  Public Sub Delete()
    Dim oTable As tblGLBUIDAS = OpenTable()
    Dim gGone As Guid = Insert(oTable, "A"), gKept As Guid = Insert(oTable, "B")
    Assert.Equal(0S, ReadByUid(oTable, gGone))
    ' btrDelete removes the record last read, which is gGone; gKept is still found afterwards.
    Assert.Equal(0S, oTable.btrDelete())
    Assert.Equal(4S, ReadByUid(oTable, gGone))
    Assert.Equal(0S, ReadByUid(oTable, gKept))
  End Sub

  <Fact>
  Public Sub WalkAnIndex()
    Dim oTable As tblGLBUIDAS = OpenTable()
    Insert(oTable, "C", 1) : Insert(oTable, "A", 3) : Insert(oTable, "B", 2)
    ' Walk collects each record's table name while the status is 0 and then appends the final
    ' status. So "ABC9" means three records in ascending order followed by status 9.
    Dim Walk = Function(iFirst As Int16, fnStep As Func(Of Int16)) As String
                 Dim sSeen As String = String.Empty, iStat As Int16 = iFirst
                 While iStat = 0
                   sSeen &= oTable.fldSourcePointerTable
                   iStat = fnStep()
                 End While
                 Return sSeen & iStat
               End Function
    Assert.Equal("ABC9", Walk(oTable.btrGetFirst(KeyName.Idx2),
                              Function() oTable.btrGetNext(KeyName.Idx2)))
    Assert.Equal("CBA9", Walk(oTable.btrGetLast(KeyName.Idx2),
                              Function() oTable.btrGetPrevious(KeyName.Idx2)))
    ' Idx4 starts with the state: 1 C, 2 B, 3 A.
    Assert.Equal("CBA9", Walk(oTable.btrGetFirst(KeyName.Idx4),
                              Function() oTable.btrGetNext(KeyName.Idx4)))
    ' pKeyBuffer starts at IntPtr.Zero, and whatever it holds after a walk is freed. It is reset
    ' to zero before the second walk.
    Dim pKeyBuffer As IntPtr = IntPtr.Zero
    Assert.Equal("ABC9", Walk(oTable.btrGetFirst(KeyName.Idx2),
                              Function() oTable.btrGetNext(KeyName.Idx2, pKeyBuffer)))
    Marshal.FreeHGlobal(pKeyBuffer)
    pKeyBuffer = IntPtr.Zero
    Assert.Equal("CBA9", Walk(oTable.btrGetLast(KeyName.Idx2),
                              Function() oTable.btrGetPrevious(KeyName.Idx2, pKeyBuffer)))
    Marshal.FreeHGlobal(pKeyBuffer)
  End Sub

  <Fact>
  Public Sub Ranges()
    Dim oTable As tblGLBUIDAS = OpenTable()
    ' Signed little-endian states: -1 < 2 < 300.
    Insert(oTable, "low", -1) : Dim gMid As Guid = Insert(oTable, "mid", 2) : Insert(oTable, "high", 300)
    ' Find sets both Idx1 segments (state and UID), calls the given read, and returns the table
    ' name on status 0 or the status as text otherwise.
    Dim Find = Function(iState As Int16, gUid As Guid, fnGet As Func(Of KeyName, Int16)) As String
                 oTable.Keys.Idx1.sgm00_StateCd = iState
                 oTable.Keys.Idx1.sgm01_UID = gUid
                 Dim iStat As Int16 = fnGet(KeyName.Idx1)
                 Return If(iStat = 0, oTable.fldSourcePointerTable, iStat.ToString)
               End Function
    Assert.Equal("mid", Find(2, Guid.Empty, AddressOf oTable.btrGetGreater))
    ' The key (2, gMid) matches mid exactly, so a strictly greater read moves on to the state-300
    ' record, whereas (2, Guid.Empty) still reaches mid.
    Assert.Equal("high", Find(2, gMid, AddressOf oTable.btrGetGreater))
    Assert.Equal("mid", Find(2, gMid, AddressOf oTable.btrGetGreaterThanOrEqual))
    Assert.Equal("low", Find(2, gMid, AddressOf oTable.btrGetLessThan))
    Assert.Equal("mid", Find(2, gMid, AddressOf oTable.btrGetLessThanOrEqual))
    ' No key lies below (-1, Guid.Empty) and none at or above state 301, so both reads end with
    ' status 9.
    Assert.Equal("9", Find(-1, Guid.Empty, AddressOf oTable.btrGetLessThan))
    Assert.Equal("9", Find(301, Guid.Empty, AddressOf oTable.btrGetGreaterThanOrEqual))
  End Sub

  <Fact>
  Public Sub Statistics()
    Dim oTable As tblGLBUIDAS = OpenTable()
    Insert(oTable, "A") : Insert(oTable, "B")
    Assert.Equal(0S, oTable.btrGetStat())
    ' The record length of 506 equals the per-row length that VartoDB_ext writes. The 8 indexes
    ' correspond to Idx0 through Idx7, and the count reflects the two inserts.
    Assert.Equal(506S, oTable.StatInformation.RecordLength)
    Assert.Equal(8, oTable.StatInformation.NrOfIndexes)
    Assert.Equal(2, oTable.StatInformation.RecordCount)
  End Sub

  <Fact>
  Public Sub SetAndGetDirectory()
    Dim oTable As New tblGLBUIDAS With {.Directory = Path.Combine(sFolder, "none")}
    ' Setting a missing folder gives status 35. After the folder is set, the bare file name in
    ' DataPath opens, and btrGetDirectory writes the folder back into Directory.
    Assert.Equal(35S, oTable.btrSetDirectory())
    oTable.Directory = sFolder
    Assert.Equal(0S, oTable.btrSetDirectory())
    oTable.DataPath = "GLBUIDAS.LXD"
    Assert.Equal(0S, oTable.btrOpen(OpenModes.Normal))
    oTable.Directory = String.Empty
    Assert.Equal(0S, oTable.btrGetDirectory(0))
    Assert.Equal(sFolder, oTable.Directory)
  End Sub

  <Fact>
  Public Sub Bookmarks()
    Dim oTable As tblGLBUIDAS = OpenTable()
    Insert(oTable, "A") : Dim gUid As Guid = Insert(oTable, "B") : Insert(oTable, "C")
    ' pPosition receives the 4-byte position of record B. Because btrGetDirectRecord reads from
    ' that position, the btrGetNext after it continues from B along Idx2 and finds C.
    Dim pPosition As IntPtr = Marshal.AllocHGlobal(4)
    ReadByUid(oTable, gUid)
    Assert.Equal(0S, oTable.btrGetPosition(pPosition))
    oTable.btrGetFirst(KeyName.Idx2)
    Assert.Equal(0S, oTable.btrGetDirectRecord(KeyName.Idx2, pPosition))
    Assert.Equal("B", oTable.fldSourcePointerTable)
    Assert.Equal(0S, oTable.btrGetNext(KeyName.Idx2))
    Assert.Equal("C", oTable.fldSourcePointerTable)
    Marshal.FreeHGlobal(pPosition)
  End Sub

  <Fact>
  Public Sub Steps()
    Dim oTable As tblGLBUIDAS = OpenTable()
    Insert(oTable, "C") : Insert(oTable, "A") : Insert(oTable, "B")
    Dim sSeen As String = String.Empty
    ' The step reads follow the file's own order, which here is the insert order C, A, B, not any
    ' key order. The reverse walk adds B, A, C and ends with status 9.
    Dim iStat As Int16 = oTable.btrStepFirst()
    While iStat = 0
      sSeen &= oTable.fldSourcePointerTable
      iStat = oTable.btrStepNext()
    End While
    iStat = oTable.btrStepLast()
    While iStat = 0
      sSeen &= oTable.fldSourcePointerTable
      iStat = oTable.btrStepPrevious()
    End While
    Assert.Equal("CABBAC", sSeen)
    Assert.Equal(9S, iStat)
  End Sub

  <Fact>
  Public Sub Locks()
    ' Two handles on one file stand for two users of it. A lock held through oFirst gives oSecond
    ' status 84 both on a locking read and on an update, while a read without a lock still
    ' succeeds.
    Dim oFirst As tblGLBUIDAS = OpenTable(), oSecond As tblGLBUIDAS = OpenTable()
    Dim gUid As Guid = Insert(oFirst, "A")
    Assert.Equal(0S, ReadByUid(oFirst, gUid, RecordLocks.Single_No_Wait_Record_Lock))
    Assert.Equal(84S, ReadByUid(oSecond, gUid, RecordLocks.Single_No_Wait_Record_Lock))
    Assert.Equal(0S, ReadByUid(oSecond, gUid))
    Assert.Equal(84S, oSecond.btrUpdate(KeyName.Idx0))
    Assert.Equal(0S, oFirst.btrUnlock(Unlock.SingleRecordLock, IntPtr.Zero))
    Assert.Equal(0S, ReadByUid(oSecond, gUid, RecordLocks.Single_No_Wait_Record_Lock))
    Assert.Equal(0S, oSecond.btrUnlock(Unlock.SingleRecordLock, IntPtr.Zero))

    Dim pPosition As IntPtr = Marshal.AllocHGlobal(4)
    ' This lock is of the multiple kind, so releasing one record needs that record's position.
    ' That is why pPosition is taken before the unlock.
    Assert.Equal(0S, ReadByUid(oFirst, gUid, RecordLocks.Multiple_No_Wait_Record_Lock))
    oFirst.btrGetPosition(pPosition)
    Assert.Equal(84S, ReadByUid(oSecond, gUid, RecordLocks.Single_Wait_Record_Lock))
    Assert.Equal(0S, oFirst.btrUnlock(Unlock.OneRecordFromMultipleRecordLock, pPosition))
    Assert.Equal(0S, ReadByUid(oSecond, gUid, RecordLocks.Single_Wait_Record_Lock))
    Marshal.FreeHGlobal(pPosition)
  End Sub

  <Fact>
  Public Sub Owner()
    Dim sFile As String = Path.Combine(sFolder, "GLBUIDAS.LXD")
    ' The test puts an owner line in front of the file's text. Without Owner the open gives 51,
    ' and with "secret" it opens. After btrClearOwner and btrClose, a plain OpenTable succeeds.
    File.WriteAllText(sFile, "owner secret" & vbLf & File.ReadAllText(sFile))
    Dim oTable As New tblGLBUIDAS(sFolder)
    Assert.Equal(51S, oTable.btrOpen(OpenModes.Normal))
    oTable.Owner = "secret"
    Assert.Equal(0S, oTable.btrOpen(OpenModes.Normal))
    Assert.Equal(0S, oTable.btrClearOwner())
    Assert.Equal(0S, oTable.btrClose())
    OpenTable()
  End Sub

  <Fact>
  Public Sub InsertExtended()
    Dim oTable As tblGLBUIDAS = OpenTable()
    Dim oFields As FieldsClass = oTable.Fields
    ' Only UID and table are set in these rows. All three go in, AmountInserted is 3, and Fields
    ' keeps the same object throughout the call.
    oTable.Fields_ext = {New FieldsClass With {.fldUID = Guid.NewGuid, .fldSourcePointerTable = "A"},
                         New FieldsClass With {.fldUID = Guid.NewGuid, .fldSourcePointerTable = "B"},
                         New FieldsClass With {.fldUID = Guid.NewGuid, .fldSourcePointerTable = "C"}}
    Assert.Equal(0S, oTable.btrInsertExtended(KeyName.Idx0))
    Assert.Equal(3S, oTable.ExtendedStatInfo.AmountInserted)
    Assert.Same(oFields, oTable.Fields)
    For Each oRow As FieldsClass In oTable.Fields_ext
      Assert.Equal(0S, ReadByUid(oTable, oRow.fldUID))
      Assert.Equal(oRow.fldSourcePointerTable, oTable.fldSourcePointerTable)
    Next
    ' The engine stops at the first row that fails and reports how many went in before it.
    oTable.Fields_ext = {New FieldsClass With {.fldUID = Guid.NewGuid, .fldSourcePointerTable = "D"},
                         oTable.Fields_ext(0)}
    Assert.Equal(5S, oTable.btrInsertExtended(KeyName.Idx0))
    Assert.Equal(1S, oTable.ExtendedStatInfo.AmountInserted)
  End Sub

  <Fact>
  Public Sub Percentages()
    Dim oTable As tblGLBUIDAS = OpenTable()
    Insert(oTable, "B") : Insert(oTable, "C") : Insert(oTable, "A")
    ' Along Idx2, percentage 0 picks the first record and 10000 picks the last. btrFindPercentage,
    ' called on the last record, gives back 10000.
    Assert.Equal(0S, oTable.btrGetByPercentage(KeyName.Idx2, 0))
    Assert.Equal("A", oTable.fldSourcePointerTable)
    Assert.Equal(0S, oTable.btrGetByPercentage(KeyName.Idx2, 10000))
    Assert.Equal("C", oTable.fldSourcePointerTable)
    Dim iPercentage As Int16 = -1
    oTable.btrGetLast(KeyName.Idx2)
    Assert.Equal(0S, oTable.btrFindPercentage(KeyName.Idx2, iPercentage))
    Assert.Equal(10000S, iPercentage)
  End Sub

  <Fact>
  Public Sub ClientIds()
    ' The client id is 16 bytes taken from a Guid. Calls that use the opening id succeed, while
    ' another id gets status 3, as the closed table did in OpenAndClose.
    Dim aClient() As Byte = Guid.NewGuid.ToByteArray
    Dim oTable As New tblGLBUIDAS(sFolder)
    Assert.Equal(0S, oTable.btrOpen(OpenModes.Normal, aClient))
    oTable.Fields.fldUID = Guid.NewGuid
    Assert.Equal(0S, oTable.btrInsert(KeyName.Idx0, aClient))
    Assert.Equal(0S, oTable.btrGetFirst(KeyName.Idx0, aClient))
    Assert.Equal(3S, oTable.btrGetFirst(KeyName.Idx0, Guid.NewGuid.ToByteArray))
    Assert.Equal(0S, oTable.btrClose(aClient))
  End Sub

  <Fact>
  Public Sub TrimStrings()
    Dim oTable As tblGLBUIDAS = OpenTable()
    oTable.fldDummy200 = "AB"
    oTable.btrInsert(KeyName.Idx0)
    oTable.btrStepFirst()
    ' Without the trim flag, a 200-wide string comes back padded with spaces. A table constructed
    ' with True gives back only "AB", even though it reads the same record through a second open
    ' handle.
    Assert.Equal("AB" & New String(" "c, 198), oTable.fldDummy200)
    Dim oTrimmed As New tblGLBUIDAS(sFolder, True)
    oTrimmed.btrOpen(OpenModes.Normal)
    oTrimmed.btrStepFirst()
    Assert.Equal("AB", oTrimmed.fldDummy200)
  End Sub
End Class

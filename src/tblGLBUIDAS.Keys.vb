Partial Public Class tblGLBUIDAS

#Region " Key buffer ****************************************************************************"
  ''' <summary>
  ''' Fills the key buffer for Key_nr from Keys. The segments stand back to back in sgm order, each
  ''' in the width and form its field has in the record: DomainUid strings 41 bytes, PointerTable
  ''' and PointerCd strings 21, PointerId 8, StateCd 2 and UID 16. Example: Idx2 takes
  ''' 41 + 21 + 21 + 8 + 16 = 107 bytes. Any other key number writes nothing.
  ''' </summary>
  Private Sub VartoKB(ByVal pPtr As IntPtr, ByVal Key_nr As KeyName)
    ' Each offset is the running sum of the widths before it. For Idx3, StateCd sits at 41 + 21 +
    ' 21 + 8 = 91 and UID at 93, so the buffer is 109 bytes. Idx4 puts StateCd first, so its
    ' strings start at 2 and it also ends at 109. A change to any field width moves every later
    ' offset, both here and in KBtoVar.
    Select Case Key_nr
      Case KeyName.Idx0
        KBWriteGuid(pPtr, 0, pvKeys.Idx0.sgm00_UID)
      Case KeyName.Idx1
        Cmmn_WriteInt16(pPtr, 0, pvKeys.Idx1.sgm00_StateCd)
        KBWriteGuid(pPtr, 2, pvKeys.Idx1.sgm01_UID)
      Case KeyName.Idx2
        With pvKeys.Idx2
          KBWriteString(pPtr, 0, .sgm00_SourceDomainUid, 41)
          KBWriteString(pPtr, 41, .sgm01_SourcePointerTable, 21)
          KBWriteString(pPtr, 62, .sgm02_SourcePointerCd, 21)
          ' The 8-byte id is written with Marshal directly, because Func has helpers only up to
          ' Int32; it uses the same machine byte order as the other numbers.
          Marshal.WriteInt64(pPtr, 83, .sgm03_SourcePointerId)
          KBWriteGuid(pPtr, 91, .sgm04_UID)
        End With
      Case KeyName.Idx3
        With pvKeys.Idx3
          KBWriteString(pPtr, 0, .sgm00_SourceDomainUid, 41)
          KBWriteString(pPtr, 41, .sgm01_SourcePointerTable, 21)
          KBWriteString(pPtr, 62, .sgm02_SourcePointerCd, 21)
          Marshal.WriteInt64(pPtr, 83, .sgm03_SourcePointerId)
          Cmmn_WriteInt16(pPtr, 91, .sgm04_StateCd)
          KBWriteGuid(pPtr, 93, .sgm05_UID)
        End With
      Case KeyName.Idx4
        With pvKeys.Idx4
          Cmmn_WriteInt16(pPtr, 0, .sgm00_StateCd)
          KBWriteString(pPtr, 2, .sgm01_SourceDomainUid, 41)
          KBWriteString(pPtr, 43, .sgm02_SourcePointerTable, 21)
          KBWriteString(pPtr, 64, .sgm03_SourcePointerCd, 21)
          Marshal.WriteInt64(pPtr, 85, .sgm04_SourcePointerId)
          KBWriteGuid(pPtr, 93, .sgm05_UID)
        End With
      Case KeyName.Idx5
        With pvKeys.Idx5
          KBWriteString(pPtr, 0, .sgm00_OwnerDomainUid, 41)
          KBWriteString(pPtr, 41, .sgm01_OwnerPointerTable, 21)
          KBWriteString(pPtr, 62, .sgm02_OwnerPointerCd, 21)
          Marshal.WriteInt64(pPtr, 83, .sgm03_OwnerPointerId)
          KBWriteGuid(pPtr, 91, .sgm04_UID)
        End With
      Case KeyName.Idx6
        With pvKeys.Idx6
          KBWriteString(pPtr, 0, .sgm00_OwnerDomainUid, 41)
          KBWriteString(pPtr, 41, .sgm01_OwnerPointerTable, 21)
          KBWriteString(pPtr, 62, .sgm02_OwnerPointerCd, 21)
          Marshal.WriteInt64(pPtr, 83, .sgm03_OwnerPointerId)
          Cmmn_WriteInt16(pPtr, 91, .sgm04_StateCd)
          KBWriteGuid(pPtr, 93, .sgm05_UID)
        End With
      Case KeyName.Idx7
        With pvKeys.Idx7
          Cmmn_WriteInt16(pPtr, 0, .sgm00_StateCd)
          KBWriteString(pPtr, 2, .sgm01_OwnerDomainUid, 41)
          KBWriteString(pPtr, 43, .sgm02_OwnerPointerTable, 21)
          KBWriteString(pPtr, 64, .sgm03_OwnerPointerCd, 21)
          Marshal.WriteInt64(pPtr, 85, .sgm04_OwnerPointerId)
          KBWriteGuid(pPtr, 93, .sgm05_UID)
        End With
    End Select
  End Sub
  ''' <summary>
  ''' Copies the key buffer for Key_nr back into Keys, in the layout VartoKB writes. Each string is
  ''' read up to its first binary zero.
  ''' </summary>
  Private Sub KBtoVar(ByVal pPtr As IntPtr, ByVal Key_nr As KeyName)
    ' The reads must use the same offsets as VartoKB, because the engine returns the key in the
    ' layout the key was defined with. The tests check that every segment read back equals the
    ' record's field.
    Select Case Key_nr
      Case KeyName.Idx0
        pvKeys.Idx0.sgm00_UID = KBReadGuid(pPtr, 0)
      Case KeyName.Idx1
        pvKeys.Idx1.sgm00_StateCd = Cmmn_ReadInt16(pPtr, 0)
        pvKeys.Idx1.sgm01_UID = KBReadGuid(pPtr, 2)
      Case KeyName.Idx2
        With pvKeys.Idx2
          ' PtrToStringAnsi has no length here and stops at the first zero byte. It stays inside
          ' the segment only because each string segment holds a zero within its width.
          .sgm00_SourceDomainUid = Marshal.PtrToStringAnsi(pPtr)
          .sgm01_SourcePointerTable = Marshal.PtrToStringAnsi(IntPtr.Add(pPtr, 41))
          .sgm02_SourcePointerCd = Marshal.PtrToStringAnsi(IntPtr.Add(pPtr, 62))
          .sgm03_SourcePointerId = Marshal.ReadInt64(pPtr, 83)
          .sgm04_UID = KBReadGuid(pPtr, 91)
        End With
      Case KeyName.Idx3
        With pvKeys.Idx3
          .sgm00_SourceDomainUid = Marshal.PtrToStringAnsi(pPtr)
          .sgm01_SourcePointerTable = Marshal.PtrToStringAnsi(IntPtr.Add(pPtr, 41))
          .sgm02_SourcePointerCd = Marshal.PtrToStringAnsi(IntPtr.Add(pPtr, 62))
          .sgm03_SourcePointerId = Marshal.ReadInt64(pPtr, 83)
          .sgm04_StateCd = Cmmn_ReadInt16(pPtr, 91)
          .sgm05_UID = KBReadGuid(pPtr, 93)
        End With
      Case KeyName.Idx4
        With pvKeys.Idx4
          .sgm00_StateCd = Cmmn_ReadInt16(pPtr, 0)
          .sgm01_SourceDomainUid = Marshal.PtrToStringAnsi(IntPtr.Add(pPtr, 2))
          .sgm02_SourcePointerTable = Marshal.PtrToStringAnsi(IntPtr.Add(pPtr, 43))
          .sgm03_SourcePointerCd = Marshal.PtrToStringAnsi(IntPtr.Add(pPtr, 64))
          .sgm04_SourcePointerId = Marshal.ReadInt64(pPtr, 85)
          .sgm05_UID = KBReadGuid(pPtr, 93)
        End With
      Case KeyName.Idx5
        With pvKeys.Idx5
          .sgm00_OwnerDomainUid = Marshal.PtrToStringAnsi(pPtr)
          .sgm01_OwnerPointerTable = Marshal.PtrToStringAnsi(IntPtr.Add(pPtr, 41))
          .sgm02_OwnerPointerCd = Marshal.PtrToStringAnsi(IntPtr.Add(pPtr, 62))
          .sgm03_OwnerPointerId = Marshal.ReadInt64(pPtr, 83)
          .sgm04_UID = KBReadGuid(pPtr, 91)
        End With
      Case KeyName.Idx6
        With pvKeys.Idx6
          .sgm00_OwnerDomainUid = Marshal.PtrToStringAnsi(pPtr)
          .sgm01_OwnerPointerTable = Marshal.PtrToStringAnsi(IntPtr.Add(pPtr, 41))
          .sgm02_OwnerPointerCd = Marshal.PtrToStringAnsi(IntPtr.Add(pPtr, 62))
          .sgm03_OwnerPointerId = Marshal.ReadInt64(pPtr, 83)
          .sgm04_StateCd = Cmmn_ReadInt16(pPtr, 91)
          .sgm05_UID = KBReadGuid(pPtr, 93)
        End With
      Case KeyName.Idx7
        With pvKeys.Idx7
          .sgm00_StateCd = Cmmn_ReadInt16(pPtr, 0)
          .sgm01_OwnerDomainUid = Marshal.PtrToStringAnsi(IntPtr.Add(pPtr, 2))
          .sgm02_OwnerPointerTable = Marshal.PtrToStringAnsi(IntPtr.Add(pPtr, 43))
          .sgm03_OwnerPointerCd = Marshal.PtrToStringAnsi(IntPtr.Add(pPtr, 64))
          .sgm04_OwnerPointerId = Marshal.ReadInt64(pPtr, 85)
          .sgm05_UID = KBReadGuid(pPtr, 93)
        End With
    End Select
  End Sub
  ''' <summary>
  ''' Writes a string segment as StructtoDB writes the field: ANSI, cut to Size - 1 bytes, then
  ''' zero-padded to Size.
  ''' </summary>
  Private Sub KBWriteString(ByVal pPtr As IntPtr, ByVal Offset As Int32, ByVal Value As String,
                            ByVal Size As Int32)
    ' The cut below counts bytes, not characters. A 46-character ASCII value in a 41-byte segment
    ' keeps its first 40 bytes, and byte 40 stays zero.
    Dim aBytes() As Byte = Encoding.Default.GetBytes(Value)
    ' pvaBt is a scratch array shared by every call, so it must hold at least Size bytes. Clearing
    ' only the first Size bytes is what creates the zero padding.
    Array.Clear(pvaBt, 0, Size)
    ' Size - 1 always leaves the last byte zero, which KBtoVar's unbounded string reads depend on.
    ' An empty string copies nothing, and the whole segment is left zero.
    Array.Copy(aBytes, pvaBt, Math.Min(aBytes.Length, Size - 1))
    ' All Size bytes are copied, so the padding also overwrites whatever an earlier key left in
    ' this part of the buffer.
    Marshal.Copy(pvaBt, 0, IntPtr.Add(pPtr, Offset), Size)
  End Sub
  Private Sub KBWriteGuid(ByVal pPtr As IntPtr, ByVal Offset As Int32, ByVal Value As Guid)
    ' ToByteArray and the Guid(Byte()) constructor use the same byte order, so a UID written here
    ' reads back unchanged through KBReadGuid.
    Marshal.Copy(Value.ToByteArray, 0, IntPtr.Add(pPtr, Offset), 16)
  End Sub
  Private Function KBReadGuid(ByVal pPtr As IntPtr, ByVal Offset As Int32) As Guid
    Dim aBytes(15) As Byte
    Marshal.Copy(IntPtr.Add(pPtr, Offset), aBytes, 0, 16)
    Return New Guid(aBytes)
  End Function
#End Region

#Region " Extended buffer ***********************************************************************"
  ''' <summary>
  ''' Builds the buffer btrInsertExtended sends from Fields_ext: the row count as Int16 at offset 0,
  ''' then per row an Int16 length of 506 and the record as StructtoDB builds it (508 bytes a row).
  ''' Fields is the same object after the call as before.
  ''' </summary>
  Private Sub VartoDB_ext(ByVal pPtr As IntPtr)
    ' StructtoDB serialises whatever pvFields holds at the time. Each row is therefore swapped
    ' into pvFields in turn, and the saved object is put back afterwards.
    Dim oFields As FieldsClass = pvFields
    Cmmn_WriteInt16(pPtr, 0, pvFieldsExtr.Length)
    For iRow As Int32 = 0 To pvFieldsExtr.Length - 1
      ' Row r keeps its length at 2 + r * 508 and its 506-byte record at 4 + r * 508. For three
      ' rows, row 1 has its length at 510 and its record at 512, and the buffer totals 2 + 3 * 508
      ' = 1526 bytes.
      Cmmn_WriteInt16(pPtr, 2 + iRow * 508, 506)
      pvFields = pvFieldsExtr(iRow)
      StructtoDB(IntPtr.Add(pPtr, 4 + iRow * 508))
    Next
    pvFields = oFields
  End Sub
#End Region

End Class

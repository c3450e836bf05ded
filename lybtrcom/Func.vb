''' <summary>
''' Common helpers for the unmanaged buffers passed to the Btrieve engine. Offsets are in bytes from
''' the start of the buffer, and numbers are read and written as Marshal does (little-endian here).
''' </summary>
Public Module Func
  ''' <summary>The character of the given code. Example: Cmmn_GetChar(32) gives a space.</summary>
  Public Function Cmmn_GetChar(ByVal Code As Int32) As Char
    Return ChrW(Code)
  End Function
  Public Function Cmmn_ReadByte(ByVal pPtr As IntPtr, ByVal Offset As Int32) As Byte
    Return Marshal.ReadByte(pPtr, Offset)
  End Function
  Public Sub Cmmn_WriteByte(ByVal pPtr As IntPtr, ByVal Offset As Int32, ByVal Value As Byte)
    Marshal.WriteByte(pPtr, Offset, Value)
  End Sub
  Public Function Cmmn_ReadInt16(ByVal pPtr As IntPtr, ByVal Offset As Int32) As Int16
    Return Marshal.ReadInt16(pPtr, Offset)
  End Function
  Public Sub Cmmn_WriteInt16(ByVal pPtr As IntPtr, ByVal Offset As Int32, ByVal Value As Int16)
    Marshal.WriteInt16(pPtr, Offset, Value)
  End Sub
  Public Function Cmmn_ReadInt32(ByVal pPtr As IntPtr, ByVal Offset As Int32) As Int32
    Return Marshal.ReadInt32(pPtr, Offset)
  End Function
  Public Sub Cmmn_WriteInt32(ByVal pPtr As IntPtr, ByVal Offset As Int32, ByVal Value As Int32)
    Marshal.WriteInt32(pPtr, Offset, Value)
  End Sub
End Module

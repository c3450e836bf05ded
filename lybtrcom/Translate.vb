''' <summary>
''' The two entry points of the Btrieve engine's client library, w3btrv7 (libw3btrv7.so on Linux).
''' Parameters in the engine's order: operation code (with any lock bias added), position block,
''' data buffer, data length (the engine writes back the length it returns), key buffer, key length
''' and key number. BTRCALLID adds the 16-byte client id.
''' </summary>
Public Module Translate
  <DllImport("w3btrv7")>
  Public Function BTRCALL(ByVal Operation As Int16, ByVal PositionBlock() As Byte,
                          ByVal DataBuffer As IntPtr, ByRef DataLength As Int16,
                          ByVal KeyBuffer As IntPtr, ByVal KeyLength As Int16,
                          ByVal KeyNumber As Int16) As Int16
  End Function
  <DllImport("w3btrv7")>
  Public Function BTRCALLID(ByVal Operation As Int16, ByVal PositionBlock() As Byte,
                            ByVal DataBuffer As IntPtr, ByRef DataLength As Int16,
                            ByVal KeyBuffer As IntPtr, ByVal KeyLength As Int16,
                            ByVal KeyNumber As Int16, ByVal ClientId() As Byte) As Int16
  End Function
End Module

Imports System.Runtime.InteropServices                                          ' Marshal
Imports System.Text                                                             ' Stringbuilder
Imports lybtrcom
Imports lybtrcom.Func
Imports lybtrcom.Translate


Partial Public Class tblGLBUIDAS
  ''' <summary>Array for usage if ByRef no array could be accepted 
  ''' and also to avoid using the Gabage collector when allocating local variables.</summary>
  Private pvPB(127) As Byte
  ''' <summary>Key buffer length.</summary>
  Private pbKBL As Int16 = 255
  ''' <summary>Multi purpose buffer pointer. Most uses are: 
  ''' data part pointer for read, write or update operations. 
  ''' Creating error messages when system.Execption errors occur.</summary>
  Private pvPtr As IntPtr
  ''' <summary>The StringBuilder object is used where possible to avoid using the Garbage
  ''' collector. The StringBuilder could cal-be minimized before passing them back
  ''' as Dynamic length structures.</summary>
  Private ReadOnly pvStBld As New StringBuilder
  ''' <summary>A second multi purpose buffer pointer. This used to be
  ''' a special pointerfor UPDATE with when a key pointer is needed for passing
  ''' a changed key. </summary>
  Private pvPtr2 As System.IntPtr
  ''' <summary>A Garbage collector handle to for most transfer operations beween
  ''' user program data area and internal data area.</summary>
  Private pvGC As GCHandle
  ''' <summary>
  ''' Normal size buffer for buffer-type conversions
  ''' </summary>
  Private pvaBt(199) As Byte, pva16(0) As UInt16, pva32(0) As UInt32, pva64(0) As UInt64
  ''' <summary>
  ''' Normal size buffer for buffer-type conversions
  ''' </summary>
  Private pvaSng(0) As Single, pvaDbl(0) As Double
  ''' <summary>Location of the data-base file.</summary>
  Private pvDataPath As String = "\\dbserver.example\LynxData1\Lynx\REP\Databases\Repository\LyGLB00\GLBUIDAS.LXD"
  ''' <summary>Location of the data-base file.</summary>
  Private pvDirectory As String = String.Empty
  ''' <summary>Name of the owner that can be set when opening the btrieve data-file.</summary>
  Private pvOwnerName As String = String.Empty

#Region " struct Keys ***************************************************************************"
  ''' <summary>
  ''' One class per index, with properties in segment order as given by the sgm prefix numbers.
  ''' Every index ends with the UID segment. The order of the Idx properties below has no effect,
  ''' since KeyName gives each index its number.
  ''' </summary>
  Public Class KeysStruct
    Public Class struct_00
      Public Property sgm00_UID As Guid = Guid.Empty
    End Class
    Public Class struct_01
      Public Property sgm00_StateCd As Int16 = 0
      Public Property sgm01_UID As Guid = Guid.Empty
    End Class
    Public Class struct_02
      Public Property sgm00_SourceDomainUid As String = String.Empty
      Public Property sgm01_SourcePointerTable As String = String.Empty
      Public Property sgm02_SourcePointerCd As String = String.Empty
      Public Property sgm03_SourcePointerId As Int64 = 0
      Public Property sgm04_UID As Guid = Guid.Empty
    End Class
    Public Class struct_03
      Public Property sgm00_SourceDomainUid As String = String.Empty
      Public Property sgm01_SourcePointerTable As String = String.Empty
      Public Property sgm02_SourcePointerCd As String = String.Empty
      Public Property sgm03_SourcePointerId As Int64 = 0
      Public Property sgm04_StateCd As Int16 = 0
      Public Property sgm05_UID As Guid = Guid.Empty
    End Class
    Public Class struct_04
      Public Property sgm00_StateCd As Int16
      Public Property sgm01_SourceDomainUid As String = String.Empty
      Public Property sgm02_SourcePointerTable As String = String.Empty
      Public Property sgm03_SourcePointerCd As String = String.Empty
      Public Property sgm04_SourcePointerId As Int64
      Public Property sgm05_UID As Guid = Guid.Empty
    End Class
    Public Class struct_05
      Public Property sgm00_OwnerDomainUid As String = String.Empty
      Public Property sgm01_OwnerPointerTable As String = String.Empty
      Public Property sgm02_OwnerPointerCd As String = String.Empty
      Public Property sgm03_OwnerPointerId As Int64 = 0
      Public Property sgm04_UID As Guid = Guid.Empty
    End Class
    Public Class struct_06
      Public Property sgm00_OwnerDomainUid As String = String.Empty
      Public Property sgm01_OwnerPointerTable As String = String.Empty
      Public Property sgm02_OwnerPointerCd As String = String.Empty
      Public Property sgm03_OwnerPointerId As Int64 = 0
      Public Property sgm04_StateCd As Int16 = 0
      Public Property sgm05_UID As Guid = Guid.Empty
    End Class
    Public Class struct_07
      Public Property sgm00_StateCd As Int16 = 0
      Public Property sgm01_OwnerDomainUid As String = String.Empty
      Public Property sgm02_OwnerPointerTable As String = String.Empty
      Public Property sgm03_OwnerPointerCd As String = String.Empty
      Public Property sgm04_OwnerPointerId As Int64 = 0
      Public Property sgm05_UID As Guid = Guid.Empty
    End Class
    Public Property Idx2 As New struct_02
    Public Property Idx4 As New struct_04
    Public Property Idx6 As New struct_06
    Public Property Idx1 As New struct_01
    Public Property Idx3 As New struct_03
    Public Property Idx5 As New struct_05
    Public Property Idx7 As New struct_07
    Public Property Idx0 As New struct_00
  End Class
  ''' <summary>
  ''' The KeyName enumerator translates key names in to their respective number.
  ''' </summary>
  Public Enum KeyName As Int32
    ''' <summary>
    ''' These values are the key numbers sent to the engine, and the declaration order does not
    ''' matter. NoCurrencyChange (-1) makes Insert and Update skip reading a key back.
    ''' </summary>
    Idx2 = 2
    Idx4 = 4
    Idx6 = 6
    Idx1 = 1
    Idx3 = 3
    Idx5 = 5
    Idx7 = 7
    Idx0 = 0
    NoCurrencyChange = -1
  End Enum
  ''' <summary>
  ''' Open modes of the Btrieve data-file.
  ''' </summary>
  Public Enum OpenModes As Int32
    ''' <summary>
    ''' Open modes are passed as the key number of the Open call.
    ''' </summary>
    Normal = 0
    Accelerated = -1
    Read_Only = -2
    Verify = -3
    Exclusive = -4
    Single_Engine_File_Sharing = -32
    Multi_Engine_File_Sharing = -64
  End Enum
  ''' <summary>
  ''' Record lock biases that are added to the Btrieve operation code.
  ''' </summary>
  Public Enum RecordLocks As Int32
    ''' <summary>
    ''' The bias is added to the operation code. Example: StepNext with Multiple_Wait_Record_Lock
    ''' sends 24 + 300 = 324. Insert, Update, Delete, Close and the directory calls take no bias.
    ''' </summary>
    NoRecordLock = 0
    Single_Wait_Record_Lock = 100
    Single_No_Wait_Record_Lock = 200
    Multiple_Wait_Record_Lock = 300
    Multiple_No_Wait_Record_Lock = 400
  End Enum
  ''' <summary>
  ''' Unlock variants passed as key number to the Btrieve Unlock operation.
  ''' </summary>
  Public Enum Unlock As Int32
    ''' <summary>
    ''' These values go out as the key number of the Unlock call; only -1 also needs a record
    ''' position.
    ''' </summary>
    SingleRecordLock = 0
    OneRecordFromMultipleRecordLock = -1
    AllMultipleRecordLocks = -2
  End Enum
  ''' <summary>
  ''' View a key as used by the Btrieve database. 
  ''' Use SetKey or GetKey for read or set a key buffer.
  ''' </summary>
  ''' <remarks>Not used in any of the Btrieve operations. 
  ''' Only used internally for SetKey and GetKey functions.</remarks>
  Private pvKeys As New KeysStruct
  ''' <summary>Should strings be trimmed.
  ''' Most programming languages do not expect netsted binary zeros and support varying
  ''' string lengths very good. There for the results can be trimmed from the 
  ''' binary zeros, the results are most of the time correct.</summary>
  Private pvTrimStrings As Boolean = False
#End Region

#Region " struct Fields *************************************************************************"
  ''' <summary>
  ''' The record is exactly 506 bytes with no padding. Pack 1 stops the marshaller from aligning the
  ''' Int64, Int16 and Int32 fields, and each field name carries its byte offset. For example, a_000
  ''' takes 41 bytes (0-40), so a_041 starts at 41, and a_174 uses 174-181 so the 16 Guid bytes
  ''' start at 182. Every data length of 506 in this class, and the 508 bytes per row in
  ''' btrInsertExtended, depend on this total. Adding, removing or resizing a field shifts every
  ''' later offset, and the layout must still match the record in the file.
  ''' </summary>
  <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi, Pack:=1, Size:=506)> _
  Friend Structure FieldsClass_priv
    ''' <summary>Dimension of the string = 40 + 1 for binary zero.</summary>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=40 + 1)> Friend a_000 As String
    ''' <summary>Dimension of the string = 20 + 1 for binary zero.</summary>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=20 + 1)> Friend a_041 As String
    ''' <summary>Dimension of the string = 20 + 1 for binary zero.</summary>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=20 + 1)> Friend a_062 As String
    ''' <summary>
    ''' This 8-byte field starts at offset 83, which is not aligned. It matches the file only
    ''' because Pack is 1.
    ''' </summary>
    Friend a_083 As Int64
    ''' <summary>Dimension of the string = 40 + 1 for binary zero.</summary>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=40 + 1)> Friend a_091 As String
    ''' <summary>Dimension of the string = 20 + 1 for binary zero.</summary>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=20 + 1)> Friend a_132 As String
    ''' <summary>Dimension of the string = 20 + 1 for binary zero.</summary>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=20 + 1)> Friend a_153 As String
    Friend a_174 As Int64
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Friend a_182() As Byte
    Friend a_198 As Int16
    ''' <summary>Dimension of the string = 100 + 1 for binary zero.</summary>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=100 + 1)> Friend a_200 As String
    Friend a_301 As Int32
    ''' <summary>
    ''' This byte at offset 305 sits directly before the 200-byte field. StructtoDB writes it as 0
    ''' on every write, and DBtoStruct never copies it out, so Fields can neither read nor set it.
    ''' </summary>
    Friend z_305_Dummy200_nullable As Byte
    ''' <summary>
    ''' With CharSet Ansi each Char marshals as one byte, so these 200 slots fill offsets 306-505
    ''' and close the 506-byte record.
    ''' </summary>
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=200)> Friend a_306() As Char
    ''' <summary>When a FieldsClass_priv structure is first used it requires to be initilized.</summary>
    Friend Sub Init()
      ' Allocates the 16 slots that the ByValArray at offset 182 declares, matching the 16 bytes
      ' of a Guid.
      ReDim a_182(15)
    End Sub
  End Structure
  Public Class FieldsClass
    Public Property fldSourceDomainUid As String = String.Empty
    Public Property fldSourcePointerTable As String = String.Empty
    Public Property fldSourcePointerCd As String = String.Empty
    Public Property fldSourcePointerId As Int64
    Public Property fldOwnerDomainUid As String = String.Empty
    Public Property fldOwnerPointerTable As String = String.Empty
    Public Property fldOwnerPointerCd As String = String.Empty
    Public Property fldOwnerPointerId As Int64
    Public Property fldUID As Guid = Guid.Empty
    Public Property fldStateCd As Int16
    Public Property fldRemark As String = String.Empty
    Public Property fldParamNumber As Int32
    Public Property fldDummy200 As String = String.Empty
  End Class
  ''' <summary>The internal 'fields' buffer.</summary>
  Private pvFields As New FieldsClass
  ''' <summary>The extended internal 'fields' buffers.</summary>
  Private pvFieldsExtr() As FieldsClass
  ''' <summary>The internal 'fields' buffer.</summary>
  Private pvFieldsIntern As New FieldsClass_priv
#End Region

#Region " Statistics ***************************************************************************"
  ''' <summary>
  ''' Changed only by btrInsertExtended.
  ''' </summary>
  Private pvStatExt As Globals.StatExtended
  ''' <summary>Btrieve statistical data that concerns the 'data-set' this class represents.</summary>
  Private pvStatInfo As Globals.StatInfo
#End Region

#Region " BaseClass *****************************************************************************"
  Public Sub New()
    ' Every constructor calls Init, so the internal structure never starts with Nothing in place
    ' of its Guid array.
    pvFieldsIntern.Init()
  End Sub
  ''' <summary>
  ''' Sets a flag whether to trim-left and trim-right all strings that are
  ''' read from the database. 
  ''' </summary>
  ''' <param name="Trim_Strings"></param><remarks>Strings also will be truncated 
  ''' if a \0 character is found.</remarks>
  Public Sub New(ByVal Trim_Strings As Boolean)
    pvTrimStrings = Trim_Strings
    pvFieldsIntern.Init()
  End Sub
  Public Sub New(ByVal DataPath As String)
    ' Only the file name of the built-in path is kept, placed in the given folder. Example:
    ' DataPath "D:\Data" gives "D:\Data\GLBUIDAS.LXD". The DataPath property setter, unlike this,
    ' replaces the whole path.
    pvDataPath = IO.Path.Combine(DataPath, IO.Path.GetFileName(pvDataPath.Replace("\", "/")))
    pvFieldsIntern.Init()
  End Sub
  ''' <summary>
  ''' Sets the first argument to the location of the database and the second
  ''' argument to whether to trim-left and trim-right all strings that are
  ''' read from the database. 
  ''' </summary>
  ''' <param name="Trim_Strings"></param><remarks>Strings also will be truncated 
  ''' if a \0 character is found.</remarks>
  Public Sub New(ByVal DataPath As String, ByVal Trim_Strings As Boolean)
    pvDataPath = IO.Path.Combine(DataPath, IO.Path.GetFileName(pvDataPath.Replace("\", "/")))
    pvTrimStrings = Trim_Strings
    pvFieldsIntern.Init()
  End Sub
#End Region

#Region " Properties ****************************************************************************"
  ''' <summary>
  ''' Each fld property reads and writes the current pvFields object. After Fields is replaced, they
  ''' act on the new object.
  ''' </summary>
  Public Property fldSourceDomainUid() As String
    Get
      Return pvFields.fldSourceDomainUid
    End Get
    Set(ByVal value As String)
      pvFields.fldSourceDomainUid = value
    End Set
  End Property
  Public Property fldSourcePointerTable() As String
    Get
      Return pvFields.fldSourcePointerTable
    End Get
    Set(ByVal value As String)
      pvFields.fldSourcePointerTable = value
    End Set
  End Property
  Public Property fldSourcePointerCd() As String
    Get
      Return pvFields.fldSourcePointerCd
    End Get
    Set(ByVal value As String)
      pvFields.fldSourcePointerCd = value
    End Set
  End Property
  Public Property fldSourcePointerId() As Int64
    Get
      Return pvFields.fldSourcePointerId
    End Get
    Set(ByVal value As Int64)
      pvFields.fldSourcePointerId = value
    End Set
  End Property
  Public Property fldOwnerDomainUid() As String
    Get
      Return pvFields.fldOwnerDomainUid
    End Get
    Set(ByVal value As String)
      pvFields.fldOwnerDomainUid = value
    End Set
  End Property
  Public Property fldOwnerPointerTable() As String
    Get
      Return pvFields.fldOwnerPointerTable
    End Get
    Set(ByVal value As String)
      pvFields.fldOwnerPointerTable = value
    End Set
  End Property
  Public Property fldOwnerPointerCd() As String
    Get
      Return pvFields.fldOwnerPointerCd
    End Get
    Set(ByVal value As String)
      pvFields.fldOwnerPointerCd = value
    End Set
  End Property
  Public Property fldOwnerPointerId() As Int64
    Get
      Return pvFields.fldOwnerPointerId
    End Get
    Set(ByVal value As Int64)
      pvFields.fldOwnerPointerId = value
    End Set
  End Property
  Public Property fldUID() As Guid
    Get
      Return pvFields.fldUID
    End Get
    Set(ByVal value As Guid)
      pvFields.fldUID = value
    End Set
  End Property
  Public Property fldStateCd() As Int16
    Get
      Return pvFields.fldStateCd
    End Get
    Set(ByVal value As Int16)
      pvFields.fldStateCd = value
    End Set
  End Property
  Public Property fldRemark() As String
    Get
      Return pvFields.fldRemark
    End Get
    Set(ByVal value As String)
      pvFields.fldRemark = value
    End Set
  End Property
  Public Property fldParamNumber() As Int32
    Get
      Return pvFields.fldParamNumber
    End Get
    Set(ByVal value As Int32)
      pvFields.fldParamNumber = value
    End Set
  End Property
  Public Property fldDummy200() As String
    Get
      Return pvFields.fldDummy200
    End Get
    Set(ByVal value As String)
      pvFields.fldDummy200 = value
    End Set
  End Property
  ''' <summary>Location of the data-base file.</summary>
  Public Property DataPath() As String
    Get
      Return pvDataPath
    End Get
    Set(ByVal value As String)
      ' Replaces the whole path. The path is read only by btrOpen, so it must be set before
      ' opening.
      pvDataPath = value
    End Set
  End Property
  ''' <summary>Owner name used when opening the btrieve data-file.</summary>
  Public Property Owner() As String
    Get
      Return pvOwnerName
    End Get
    Set(ByVal value As String)
      ' An owner made only of spaces opens the file as if no owner were given.
      pvOwnerName = value
    End Set
  End Property
  Public Property Directory() As String
    Get
      Return pvDirectory
    End Get
    Set(ByVal value As String)
      ' btrSetDirectory sends this value; btrGetDirectory overwrites it on success.
      pvDirectory = value
    End Set
  End Property
  Public Property Keys() As KeysStruct
    Get
      Return pvKeys
    End Get
    Set(ByVal value As KeysStruct)
      pvKeys = value
    End Set
  End Property
  Public Property TrimStrings() As Boolean
    Get
      Return pvTrimStrings
    End Get
    Set(ByVal value As Boolean)
      pvTrimStrings = value
    End Set
  End Property
  ''' <summary>
  ''' The given object becomes the record buffer. Later writes take their values from it, and later
  ''' successful reads overwrite it in place.
  ''' </summary>
  Public Property Fields() As FieldsClass
    Get
      Return pvFields
    End Get
    Set(ByVal value As FieldsClass)
      pvFields = value
    End Set
  End Property
  ''' <summary>
  ''' Only btrInsertExtended reads this array. Its Length sets the buffer size, and at most 64 rows
  ''' keep that size within Int16.
  ''' </summary>
  Public Property Fields_ext() As FieldsClass()
    Get
      Return pvFieldsExtr
    End Get
    Set(ByVal value As FieldsClass())
      pvFieldsExtr = value
    End Set
  End Property
  Public ReadOnly Property ExtendedStatInfo() As Globals.StatExtended
    Get
      Return pvStatExt
    End Get
  End Property
  Public ReadOnly Property StatInformation() As Globals.StatInfo
    Get
      Return pvStatInfo
    End Get
  End Property
#End Region

#Region " DBtoStruct/StructtoDB ****************************************************************"
  Private Sub DBtoStruct(ByRef pPtr1 As IntPtr, pDBL As Int16)
    ' PtrToStructure builds a fresh structure from the returned bytes and replaces pvFieldsIntern.
    ' The values are then copied into the existing pvFields object, so a FieldsClass reference
    ' taken from Fields changes on every successful read.
    pvFieldsIntern = Marshal.PtrToStructure(Of FieldsClass_priv)(pPtr1)
    pvFields.fldSourceDomainUid = pvFieldsIntern.a_000
    pvFields.fldSourcePointerTable = pvFieldsIntern.a_041
    pvFields.fldSourcePointerCd = pvFieldsIntern.a_062
    pvFields.fldSourcePointerId = pvFieldsIntern.a_083
    pvFields.fldOwnerDomainUid = pvFieldsIntern.a_091
    pvFields.fldOwnerPointerTable = pvFieldsIntern.a_132
    pvFields.fldOwnerPointerCd = pvFieldsIntern.a_153
    pvFields.fldOwnerPointerId = pvFieldsIntern.a_174
    pvFields.fldUID = New Guid(pvFieldsIntern.a_182)
    pvFields.fldStateCd = pvFieldsIntern.a_198
    pvFields.fldRemark = pvFieldsIntern.a_200
    pvFields.fldParamNumber = pvFieldsIntern.a_301
    ' TrimStrings affects only fldDummy200. The ByValTStr fields already stop at the first binary
    ' zero when read, and any spaces inside them are kept whatever this flag says.
    If pvTrimStrings Then
      pvFields.fldDummy200 = New String(pvFieldsIntern.a_306).Trim
    Else
      pvFields.fldDummy200 = New String(pvFieldsIntern.a_306)
    End If
  End Sub
  Private Sub StructtoDB(ByRef pPtr2 As IntPtr)
    ' Each ByValTStr field keeps one byte for the terminating zero. That limits fldSourceDomainUid
    ' and fldOwnerDomainUid to 40 characters, the table and code fields to 20, and fldRemark to
    ' 100. Longer values are cut off without error when StructureToPtr runs.
    pvFieldsIntern.a_000 = pvFields.fldSourceDomainUid
    pvFieldsIntern.a_041 = pvFields.fldSourcePointerTable
    pvFieldsIntern.a_062 = pvFields.fldSourcePointerCd
    pvFieldsIntern.a_083 = pvFields.fldSourcePointerId
    pvFieldsIntern.a_091 = pvFields.fldOwnerDomainUid
    pvFieldsIntern.a_132 = pvFields.fldOwnerPointerTable
    pvFieldsIntern.a_153 = pvFields.fldOwnerPointerCd
    pvFieldsIntern.a_174 = pvFields.fldOwnerPointerId
    pvFieldsIntern.a_182 = pvFields.fldUID.ToByteArray
    pvFieldsIntern.a_198 = pvFields.fldStateCd
    pvFieldsIntern.a_200 = pvFields.fldRemark
    pvFieldsIntern.a_301 = pvFields.fldParamNumber
    ' Always 0, whatever value this byte had in the file.
    pvFieldsIntern.z_305_Dummy200_nullable = 0
    ' PadRight(200) makes the char array at least the 200 slots the ByValArray declares, and an
    ' empty fldDummy200 is stored as 200 spaces. Because of this padding, a value read back
    ' without TrimStrings carries trailing spaces: "AB" returns as "AB" followed by 198 spaces.
    pvFieldsIntern.a_306 = pvFields.fldDummy200.PadRight(200).ToCharArray
    ' The whole 506-byte record is rebuilt from pvFields every time. Insert and update therefore
    ' write every field, including fields the caller never set and never read from the file.
    Marshal.StructureToPtr(pvFieldsIntern, pPtr2, True)
  End Sub
#End Region

#Region " Btrieve functions *******************************************************************"
  ''' <summary>
  ''' Btrieve function Open() = 0
  ''' </summary>
  ''' <param name="Mode">OpenModes enumerator</param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrOpen(ByVal Mode As OpenModes, _
                                      ByVal ClientId() As Byte) As Int16
    Dim sDta_Path As String = Me.pvDataPath & Cmmn_GetChar(32)
    Dim iDta_Path As Int16 = sDta_Path.Length + 1
    Dim pDta_Path As IntPtr = Marshal.AllocHGlobal(iDta_Path)
    Dim BufferCount As Int16     'Owner name = buffer
    Dim pBuffer As IntPtr
    ' An owner name that is empty or only spaces sends no owner buffer and a length of 0.
    ' Otherwise the name is sent with a terminating zero, so BufferCount is the name length plus
    ' 1. Example: "abc" sends 4 bytes, the last one 0.
    If Me.pvOwnerName.Trim.Length = 0 Then
      BufferCount = 0 'This length means no owner
      pBuffer = IntPtr.Zero
    Else
      BufferCount = Me.pvOwnerName.Length + 1
      pBuffer = Marshal.AllocHGlobal(BufferCount)
      Marshal.Copy(Encoding.Default.GetBytes(Me.pvOwnerName), 0, pBuffer, BufferCount - 1)
      Cmmn_WriteByte(pBuffer, BufferCount - 1, 0)
    End If
    Marshal.Copy(Encoding.Default.GetBytes(sDta_Path), 0, pDta_Path, iDta_Path - 1)
    Cmmn_WriteByte(pDta_Path, iDta_Path - 2, 0)
    ' The open mode travels in the key-number argument, and the data path goes in the key-buffer
    ' slot. pvPB receives the position block that every later call on this instance passes back,
    ' so one instance stands for one open file.
    Dim iStat As Int16 = BTRCALLID(0, Me.pvPB, pBuffer, BufferCount, pDta_Path, pbKBL,
                                   Mode, ClientId)
    ' The owner buffer is allocated only when BufferCount is above 0, so it is freed only in that
    ' case. Both buffers are released right after the call, whatever the status.
    If BufferCount > 0 Then Marshal.FreeHGlobal(pBuffer)
    Marshal.FreeHGlobal(pDta_Path)
    Return iStat
  End Function
  ''' <summary>
  ''' Btrieve function Open() = 0
  ''' </summary>
  ''' <param name="Mode">OpenModes enumerator</param><returns></returns>
  Public Overridable Function btrOpen(ByVal Mode As OpenModes) As Int16
    Dim sDta_Path As String = Me.pvDataPath & Cmmn_GetChar(32)
    Dim iDta_Path As Int16 = sDta_Path.Length + 1
    Dim pDta_Path As IntPtr = Marshal.AllocHGlobal(iDta_Path)
    Dim BufferCount As Int16     'Owner name = buffer
    Dim pBuffer As IntPtr
    If Me.pvOwnerName.Trim.Length = 0 Then
      BufferCount = 0 'This length means no owner
      pBuffer = IntPtr.Zero
    Else
      BufferCount = Me.pvOwnerName.Length + 1
      pBuffer = Marshal.AllocHGlobal(BufferCount)
      Marshal.Copy(Encoding.Default.GetBytes(Me.pvOwnerName), 0, pBuffer, BufferCount - 1)
      Cmmn_WriteByte(pBuffer, BufferCount - 1, 0)
    End If
    Marshal.Copy(Encoding.Default.GetBytes(sDta_Path), 0, pDta_Path, iDta_Path - 1)
    Cmmn_WriteByte(pDta_Path, iDta_Path - 2, 0)
    Dim iStat As Int16 = BTRCALL(0, Me.pvPB, pBuffer, BufferCount, pDta_Path, pbKBL,
                                 Mode)
    If BufferCount > 0 Then Marshal.FreeHGlobal(pBuffer)
    Marshal.FreeHGlobal(pDta_Path)
    Return iStat
  End Function

  ''' <summary>
  ''' Btrieve function Close() = 1
  ''' </summary>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrClose(ByVal ClientId() As Byte) As Int16
    ' Close releases the file held by pvPB. Any later operation on this instance needs a new
    ' btrOpen first.
    Dim DataLength As Int16 = 0
    Return BTRCALLID(1, Me.pvPB, IntPtr.Zero, DataLength,
                     System.IntPtr.Zero, 0, 0, ClientId)
  End Function
  ''' <summary>
  ''' Btrieve function Close() = 1
  ''' </summary><returns></returns>
  Public Overridable Function btrClose() As Int16
    Dim DataLength As Int16 = 0
    Return BTRCALL(1, Me.pvPB, IntPtr.Zero, DataLength,
                    System.IntPtr.Zero, 0, 0)
  End Function

  ''' <summary>
  ''' Btrieve function Insert() = 2
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrInsert(ByVal Key_nr As KeyName, ByVal ClientId() As Byte) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim pKeyBuffer As IntPtr = Marshal.AllocHGlobal(pbKBL)
    ' The record is copied into unmanaged memory before the call. The key buffer is not filled,
    ' because the engine returns the key value of Key_nr into it.
    StructtoDB(pData)
    Dim iStat As Int16 = BTRCALLID(2, Me.pvPB, pData, DataLength, pKeyBuffer,
                                   pbKBL, Key_nr, ClientId)
    ' With KeyName.NoCurrencyChange (-1) no key is read back. Keys is refreshed only for key
    ' numbers 0-7, and only when the status is 0.
    If Key_nr >= 0 AndAlso iStat = 0 Then KBtoVar(pKeyBuffer, Key_nr)
    Marshal.FreeHGlobal(pKeyBuffer)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function
  ''' <summary>
  ''' Btrieve function Insert() = 2
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param><returns></returns>
  Public Overridable Function btrInsert(ByVal Key_nr As KeyName) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim pKeyBuffer As IntPtr = Marshal.AllocHGlobal(pbKBL)
    StructtoDB(pData)
    Dim iStat As Int16 = BTRCALL(2, Me.pvPB, pData, DataLength, pKeyBuffer, pbKBL, Key_nr)
    If Key_nr >= 0 AndAlso iStat = 0 Then KBtoVar(pKeyBuffer, Key_nr)
    Marshal.FreeHGlobal(pKeyBuffer)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function

  ''' <summary>
  ''' Btrieve function Update() = 3
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrUpdate(ByVal Key_nr As KeyName, ByVal ClientId() As Byte) As Int16
    Dim iDtaL As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(iDtaL)
    Dim pKeyBuffer As IntPtr = Marshal.AllocHGlobal(pbKBL)
    ' Update writes the whole 506-byte record over the current record of this position block. A
    ' successful get or step must come first. Key number -1 again skips reading a key back.
    StructtoDB(pData)
    Dim iStat As Int16 = BTRCALLID(3, Me.pvPB, pData, iDtaL, pKeyBuffer,
                                   pbKBL, Key_nr, ClientId)
    If Key_nr >= 0 AndAlso iStat = 0 Then KBtoVar(pKeyBuffer, Key_nr)
    Marshal.FreeHGlobal(pKeyBuffer)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function
  ''' <summary>
  ''' Btrieve function Update() = 3
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param><returns></returns>
  Public Overridable Function btrUpdate(ByVal Key_nr As KeyName) As Int16
    Dim iDtaL As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(iDtaL)
    Dim pKeyBuffer As IntPtr = Marshal.AllocHGlobal(pbKBL)
    StructtoDB(pData)
    Dim iStat As Int16 = BTRCALL(3, Me.pvPB, pData, iDtaL, pKeyBuffer, pbKBL, Key_nr)
    If Key_nr >= 0 AndAlso iStat = 0 Then KBtoVar(pKeyBuffer, Key_nr)
    Marshal.FreeHGlobal(pKeyBuffer)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function

  ''' <summary>
  ''' Btrieve function Delete() = 4
  ''' </summary>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrDelete(ByVal ClientId() As Byte) As Int16
    ' Delete takes no buffers. It removes the current record of this position block, so a
    ' successful get or step must come first.
    Dim DataLength As Int16 = 0
    Return BTRCALLID(4, Me.pvPB, IntPtr.Zero, DataLength, System.IntPtr.Zero,
                    0, 0, ClientId)
  End Function
  ''' <summary>
  ''' Btrieve function Delete() = 4
  ''' </summary><returns></returns>
  Public Overridable Function btrDelete() As Int16
    Dim DataLength As Int16 = 0
    Return BTRCALL(4, Me.pvPB, IntPtr.Zero, DataLength, System.IntPtr.Zero,
                    0, 0)
  End Function

  ''' <summary>
  ''' Btrieve function GetEqual() = 5
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrGetEqual(ByVal Key_nr As KeyName, ByVal ClientId() As Byte) As Int16
    Return btrGetEqual(Key_nr, RecordLocks.NoRecordLock, ClientId)
  End Function
  ''' <summary>
  ''' Btrieve function GetEqual() = 5
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param><returns></returns>
  Public Overridable Function btrGetEqual(ByVal Key_nr As KeyName) As Int16
    Return btrGetEqual(Key_nr, RecordLocks.NoRecordLock)
  End Function
  ''' <summary>
  ''' Btrieve function GetEqual() = 5
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="Lock_Bias">RecordLocks enumerator</param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrGetEqual(ByVal Key_nr As KeyName, ByVal Lock_Bias As RecordLocks,
                                          ByVal ClientId() As Byte) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim pKeyBuffer As IntPtr = Marshal.AllocHGlobal(pbKBL)
    ' The key buffer is filled from Keys for Key_nr before the call. The search value must
    ' therefore be set in the matching Keys.IdxN segments first.
    VartoKB(pKeyBuffer, Key_nr)
    ' The lock bias is added to the operation code. Example: GetEqual with
    ' Single_No_Wait_Record_Lock sends 5 + 200 = 205, while NoRecordLock adds 0 and leaves the
    ' plain code.
    Dim iStat As Int16 = BTRCALLID(CType(Lock_Bias + 5, Int16),
                                   Me.pvPB, pData, DataLength, pKeyBuffer, pbKBL, Key_nr, ClientId)
    ' Fields and Keys change only when the status is 0. On any other status both keep the values
    ' from the last successful call.
    If iStat = 0 Then
      DBtoStruct(pData, DataLength)
      KBtoVar(pKeyBuffer, Key_nr)
    End If
    Marshal.FreeHGlobal(pKeyBuffer)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function
  ''' <summary>
  ''' Btrieve function GetEqual() = 5
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="Lock_Bias">RecordLocks enumerator</param><returns></returns>
  Public Overridable Function btrGetEqual(ByVal Key_nr As KeyName,
                                          ByVal Lock_Bias As RecordLocks) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim pKeyBuffer As IntPtr = Marshal.AllocHGlobal(pbKBL)
    VartoKB(pKeyBuffer, Key_nr)
    Dim iStat As Int16 = BTRCALL(CType(Lock_Bias + 5, Int16),
                                 Me.pvPB, pData, DataLength, pKeyBuffer, pbKBL, Key_nr)
    If iStat = 0 Then
      DBtoStruct(pData, DataLength)
      KBtoVar(pKeyBuffer, Key_nr)
    End If
    Marshal.FreeHGlobal(pKeyBuffer)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function

  ''' <summary>
  ''' Btrieve function GetNext() = 6
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="Lock_Bias">RecordLocks enumerator</param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrGetNext(ByVal Key_nr As KeyName, ByVal Lock_Bias As RecordLocks,
                                         ByVal ClientId() As Byte) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim pKeyBuffer As IntPtr = Marshal.AllocHGlobal(pbKBL)
    ' GetNext continues from the position held in pvPB. The key buffer is still rebuilt from Keys,
    ' which the previous successful read refreshed through KBtoVar, so changing Keys between calls
    ' changes what is sent.
    VartoKB(pKeyBuffer, Key_nr)
    Dim iStat As Int16 = BTRCALLID(CType(Lock_Bias + 6, Int16),
                                   Me.pvPB, pData, DataLength, pKeyBuffer, pbKBL, Key_nr, ClientId)
    If iStat = 0 Then
      DBtoStruct(pData, DataLength)
      KBtoVar(pKeyBuffer, Key_nr)
    End If
    Marshal.FreeHGlobal(pKeyBuffer)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function
  ''' <summary>
  ''' Btrieve function GetNext() = 6
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="Lock_Bias">RecordLocks enumerator</param><returns></returns>
  Public Overridable Function btrGetNext(ByVal Key_nr As KeyName, ByVal Lock_Bias As RecordLocks) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim pKeyBuffer As IntPtr = Marshal.AllocHGlobal(pbKBL)
    VartoKB(pKeyBuffer, Key_nr)
    Dim iStat As Int16 = BTRCALL(CType(Lock_Bias + 6, Int16), Me.pvPB, pData, DataLength,
                                 pKeyBuffer, pbKBL, Key_nr)
    If iStat = 0 Then
      DBtoStruct(pData, DataLength)
      KBtoVar(pKeyBuffer, Key_nr)
    End If
    Marshal.FreeHGlobal(pKeyBuffer)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function
  ''' <summary>
  ''' Btrieve function GetNext() = 6
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrGetNext(ByVal Key_nr As KeyName, ByVal ClientId() As Byte) As Int16
    Return btrGetNext(Key_nr, RecordLocks.NoRecordLock, ClientId)
  End Function
  ''' <summary>
  ''' Btrieve function GetNext() = 6
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param><returns></returns>
  Public Overridable Function btrGetNext(ByVal Key_nr As KeyName) As Int16
    Return btrGetNext(Key_nr, RecordLocks.NoRecordLock)
  End Function

  ''' <summary>
  ''' Btrieve function GetNext() = 6
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="Lock_Bias">RecordLocks enumerator</param>
  ''' <param name="KeyBuffer">Bytebuffer to pass a specific keyvalue</param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrGetNext(ByVal Key_nr As KeyName, ByRef KeyBuffer As IntPtr,
                                         ByVal Lock_Bias As RecordLocks, ByVal ClientId() As Byte) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim iStat As Int16
    ' When the caller passes IntPtr.Zero, a 255-byte buffer is allocated, filled from Keys and
    ' handed back through the ByRef argument. It is never freed here, so the caller owns it and
    ' must release it with Marshal.FreeHGlobal. Passing the same pointer to later calls keeps
    ' stepping from the key the engine left in it, without going through Keys.
    If KeyBuffer.Equals(IntPtr.Zero) Then
      KeyBuffer = Marshal.AllocHGlobal(pbKBL)
      VartoKB(KeyBuffer, Key_nr)
      iStat = BTRCALLID(CType(Lock_Bias + 6, Int16),
                        Me.pvPB, pData, DataLength, KeyBuffer, pbKBL, Key_nr, ClientId)
      If iStat = 0 Then DBtoStruct(pData, DataLength)
    Else
      iStat = BTRCALLID(CType(Lock_Bias + 6, Int16),
                        Me.pvPB, pData, DataLength, KeyBuffer, pbKBL, Key_nr, ClientId)
      If iStat = 0 Then DBtoStruct(pData, DataLength)
    End If
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function
  ''' <summary>
  ''' Btrieve function GetNext() = 6
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="Lock_Bias">RecordLocks enumerator</param>
  ''' <param name="KeyBuffer">Bytebuffer to pass a specific keyvalue</param><returns></returns>
  Public Overridable Function btrGetNext(ByVal Key_nr As KeyName, ByRef KeyBuffer As IntPtr,
                                         ByVal Lock_Bias As RecordLocks) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim iStat As Int16
    If KeyBuffer.Equals(IntPtr.Zero) Then
      KeyBuffer = Marshal.AllocHGlobal(pbKBL)
      VartoKB(KeyBuffer, Key_nr)
      iStat = BTRCALL(CType(Lock_Bias + 6, Int16),
                      Me.pvPB, pData, DataLength, KeyBuffer, pbKBL, Key_nr)
      If iStat = 0 Then DBtoStruct(pData, DataLength)
    Else
      iStat = BTRCALL(CType(Lock_Bias + 6, Int16),
                      Me.pvPB, pData, DataLength, KeyBuffer, pbKBL, Key_nr)
      If iStat = 0 Then DBtoStruct(pData, DataLength)
    End If
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function

  ''' <summary>
  ''' Btrieve function GetNext() = 6
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="KeyBuffer">Bytebuffer to pass a specific keyvalue</param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrGetNext(ByVal Key_nr As KeyName, ByRef KeyBuffer As IntPtr,
                                         ByVal ClientId() As Byte) As Int16
    Return btrGetNext(Key_nr, KeyBuffer, RecordLocks.NoRecordLock, ClientId)
  End Function
  ''' <summary>
  ''' Btrieve function GetNext() = 6
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="KeyBuffer">Bytebuffer to pass a specific keyvalue</param><returns></returns>
  Public Overridable Function btrGetNext(ByVal Key_nr As KeyName, ByRef KeyBuffer As IntPtr) As Int16
    Return btrGetNext(Key_nr, KeyBuffer, RecordLocks.NoRecordLock)
  End Function

  ''' <summary>
  ''' Btrieve function GetPrevious() = 7
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="Lock_Bias">RecordLocks enumerator</param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrGetPrevious(ByVal Key_nr As KeyName, ByVal Lock_Bias As RecordLocks,
                                             ByVal ClientId() As Byte) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim pKeyBuffer As IntPtr = Marshal.AllocHGlobal(pbKBL)
    VartoKB(pKeyBuffer, Key_nr)
    Dim iStat As Int16 = BTRCALLID(CType(Lock_Bias + 7, Int16),
                                   Me.pvPB, pData, DataLength, pKeyBuffer, pbKBL, Key_nr, ClientId)
    If iStat = 0 Then
      DBtoStruct(pData, DataLength)
      KBtoVar(pKeyBuffer, Key_nr)
    End If
    Marshal.FreeHGlobal(pKeyBuffer)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function
  ''' <summary>
  ''' Btrieve function GetPrevious() = 7
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="Lock_Bias">RecordLocks enumerator</param><returns></returns>
  Public Overridable Function btrGetPrevious(ByVal Key_nr As KeyName, ByVal Lock_Bias As RecordLocks) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim pKeyBuffer As IntPtr = Marshal.AllocHGlobal(pbKBL)
    VartoKB(pKeyBuffer, Key_nr)
    Dim iStat As Int16 = BTRCALL(CType(Lock_Bias + 7, Int16),
                                 Me.pvPB, pData, DataLength, pKeyBuffer, pbKBL, Key_nr)
    If iStat = 0 Then
      DBtoStruct(pData, DataLength)
      KBtoVar(pKeyBuffer, Key_nr)
    End If
    Marshal.FreeHGlobal(pKeyBuffer)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function
  ''' <summary>
  ''' Btrieve function GetPrevious() = 7
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrGetPrevious(ByVal Key_nr As KeyName, ByVal ClientId() As Byte) As Int16
    Return btrGetPrevious(Key_nr, RecordLocks.NoRecordLock, ClientId)
  End Function
  ''' <summary>
  ''' Btrieve function GetPrevious() = 7
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param><returns></returns>
  Public Overridable Function btrGetPrevious(ByVal Key_nr As KeyName) As Int16
    Return btrGetPrevious(Key_nr, RecordLocks.NoRecordLock)
  End Function

  ''' <summary>
  ''' Btrieve function GetPrevious() = 7
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="KeyBuffer">Bytebuffer to pass a specific keyvalue</param>
  ''' <param name="Lock_Bias">RecordLocks enumerator</param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrGetPrevious(ByVal Key_nr As KeyName, ByRef KeyBuffer As IntPtr,
                                             ByVal Lock_Bias As RecordLocks,
                                             ByVal ClientId() As Byte) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim iStat As Int16
    If KeyBuffer.Equals(IntPtr.Zero) Then
      KeyBuffer = Marshal.AllocHGlobal(pbKBL)
      VartoKB(KeyBuffer, Key_nr)
      iStat = BTRCALLID(CType(Lock_Bias + 7, Int16),
                        Me.pvPB, pData, DataLength, KeyBuffer, pbKBL, Key_nr, ClientId)
      If iStat = 0 Then DBtoStruct(pData, DataLength)
    Else
      iStat = BTRCALLID(CType(Lock_Bias + 7, Int16),
                        Me.pvPB, pData, DataLength, KeyBuffer, pbKBL, Key_nr, ClientId)
      If iStat = 0 Then DBtoStruct(pData, DataLength)
    End If
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function
  ''' <summary>
  ''' Btrieve function GetPrevious() = 7
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="Lock_Bias">RecordLocks enumerator</param>
  ''' <param name="KeyBuffer">Bytebuffer to pass a specific keyvalue</param><returns></returns>
  Public Overridable Function btrGetPrevious(ByVal Key_nr As KeyName, ByRef KeyBuffer As IntPtr,
                                             ByVal Lock_Bias As RecordLocks) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim iStat As Int16
    If KeyBuffer.Equals(IntPtr.Zero) Then
      KeyBuffer = Marshal.AllocHGlobal(pbKBL)
      VartoKB(KeyBuffer, Key_nr)
      iStat = BTRCALL(CType(Lock_Bias + 7, Int16),
                      Me.pvPB, pData, DataLength, KeyBuffer, pbKBL, Key_nr)
      If iStat = 0 Then DBtoStruct(pData, DataLength)
    Else
      iStat = BTRCALL(CType(Lock_Bias + 7, Int16),
                      Me.pvPB, pData, DataLength, KeyBuffer, pbKBL, Key_nr)
      If iStat = 0 Then DBtoStruct(pData, DataLength)
    End If
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function

  ''' <summary>
  ''' Btrieve function GetPrevious() = 7
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="KeyBuffer">Bytebuffer to pass a specific keyvalue</param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrGetPrevious(ByVal Key_nr As KeyName, ByRef KeyBuffer As IntPtr,
                                             ByVal ClientId() As Byte) As Int16
    Return btrGetPrevious(Key_nr, KeyBuffer, RecordLocks.NoRecordLock, ClientId)
  End Function
  ''' <summary>
  ''' Btrieve function GetPrevious() = 7
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="KeyBuffer">Bytebuffer to pass a specific keyvalue</param><returns></returns>
  Public Overridable Function btrGetPrevious(ByVal Key_nr As KeyName, ByRef KeyBuffer As IntPtr) As Int16
    Return btrGetPrevious(Key_nr, KeyBuffer, RecordLocks.NoRecordLock)
  End Function

  ''' <summary>
  ''' Btrieve function GetGreater() = 8
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrGetGreater(ByVal Key_nr As KeyName,
                                            ByVal ClientId() As Byte) As Int16
    Return btrGetGreater(Key_nr, RecordLocks.NoRecordLock, ClientId)
  End Function
  ''' <summary>
  ''' Btrieve function GetGreater() = 8
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param><returns></returns>
  Public Overridable Function btrGetGreater(ByVal Key_nr As KeyName) As Int16
    Return btrGetGreater(Key_nr, RecordLocks.NoRecordLock)
  End Function
  ''' <summary>
  ''' Btrieve function GetGreater() = 8
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="Lock_Bias">RecordLocks enumerator</param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrGetGreater(ByVal Key_nr As KeyName, ByVal Lock_Bias As RecordLocks,
                                            ByVal ClientId() As Byte) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim pKeyBuffer As IntPtr = Marshal.AllocHGlobal(pbKBL)
    VartoKB(pKeyBuffer, Key_nr)
    Dim iStat As Int16 = BTRCALLID(CType(Lock_Bias + 8, Int16),
                                   Me.pvPB, pData, DataLength, pKeyBuffer, pbKBL, Key_nr, ClientId)
    If iStat = 0 Then
      DBtoStruct(pData, DataLength)
      KBtoVar(pKeyBuffer, Key_nr)
    End If
    Marshal.FreeHGlobal(pKeyBuffer)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function
  ''' <summary>
  ''' Btrieve function GetGreater() = 8
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="Lock_Bias">RecordLocks enumerator</param><returns></returns>
  Public Overridable Function btrGetGreater(ByVal Key_nr As KeyName,
                                            ByVal Lock_Bias As RecordLocks) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim pKeyBuffer As IntPtr = Marshal.AllocHGlobal(pbKBL)
    VartoKB(pKeyBuffer, Key_nr)
    Dim iStat As Int16 = BTRCALL(CType(Lock_Bias + 8, Int16),
                                 Me.pvPB, pData, DataLength, pKeyBuffer, pbKBL, Key_nr)
    If iStat = 0 Then
      DBtoStruct(pData, DataLength)
      KBtoVar(pKeyBuffer, Key_nr)
    End If
    Marshal.FreeHGlobal(pKeyBuffer)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function

  ''' <summary>
  ''' Btrieve function GetGreaterThanOrEqual() = 9
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrGetGreaterThanOrEqual(ByVal Key_nr As KeyName,
                                                       ByVal ClientId() As Byte) As Int16
    Return btrGetGreaterThanOrEqual(Key_nr, RecordLocks.NoRecordLock, ClientId)
  End Function
  ''' <summary>
  ''' Btrieve function GetGreaterThanOrEqual() = 9
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param><returns></returns>
  Public Overridable Function btrGetGreaterThanOrEqual(ByVal Key_nr As KeyName) As Int16
    Return btrGetGreaterThanOrEqual(Key_nr, RecordLocks.NoRecordLock)
  End Function
  ''' <summary>
  ''' Btrieve function GetGreaterThanOrEqual() = 9
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="Lock_Bias">RecordLocks enumerator</param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrGetGreaterThanOrEqual(ByVal Key_nr As KeyName,
                                                       ByVal Lock_Bias As RecordLocks,
                                                       ByVal ClientId() As Byte) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim pKeyBuffer As IntPtr = Marshal.AllocHGlobal(pbKBL)
    VartoKB(pKeyBuffer, Key_nr)
    Dim iStat As Int16 = BTRCALLID(CType(Lock_Bias + 9, Int16),
                                   Me.pvPB, pData, DataLength, pKeyBuffer, pbKBL, Key_nr, ClientId)
    If iStat = 0 Then
      DBtoStruct(pData, DataLength)
      KBtoVar(pKeyBuffer, Key_nr)
    End If
    Marshal.FreeHGlobal(pKeyBuffer)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function
  ''' <summary>
  ''' Btrieve function GetGreaterThanOrEqual() = 9
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="Lock_Bias">RecordLocks enumerator</param><returns></returns>
  Public Overridable Function btrGetGreaterThanOrEqual(ByVal Key_nr As KeyName,
                                                       ByVal Lock_Bias As RecordLocks) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim pKeyBuffer As IntPtr = Marshal.AllocHGlobal(pbKBL)
    VartoKB(pKeyBuffer, Key_nr)
    Dim iStat As Int16 = BTRCALL(CType(Lock_Bias + 9, Int16),
                                 Me.pvPB, pData, DataLength, pKeyBuffer, pbKBL, Key_nr)
    If iStat = 0 Then
      DBtoStruct(pData, DataLength)
      KBtoVar(pKeyBuffer, Key_nr)
    End If
    Marshal.FreeHGlobal(pKeyBuffer)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function

  ''' <summary>
  ''' Btrieve function GetLessThan() = 10
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrGetLessThan(ByVal Key_nr As KeyName,
                                             ByVal ClientId() As Byte) As Int16
    Return btrGetLessThan(Key_nr, RecordLocks.NoRecordLock, ClientId)
  End Function
  ''' <summary>
  ''' Btrieve function GetLessThan() = 10
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param><returns></returns>
  Public Overridable Function btrGetLessThan(ByVal Key_nr As KeyName) As Int16
    Return btrGetLessThan(Key_nr, RecordLocks.NoRecordLock)
  End Function
  ''' <summary>
  ''' Btrieve function GetLessThan() = 10
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="Lock_Bias">RecordLocks enumerator</param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrGetLessThan(ByVal Key_nr As KeyName, ByVal Lock_Bias As RecordLocks,
                                             ByVal ClientId() As Byte) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim pKeyBuffer As IntPtr = Marshal.AllocHGlobal(pbKBL)
    VartoKB(pKeyBuffer, Key_nr)
    Dim iStat As Int16 = BTRCALLID(CType(Lock_Bias + 10, Int16),
                                   Me.pvPB, pData, DataLength, pKeyBuffer, pbKBL, Key_nr, ClientId)
    If iStat = 0 Then
      DBtoStruct(pData, DataLength)
      KBtoVar(pKeyBuffer, Key_nr)
    End If
    Marshal.FreeHGlobal(pKeyBuffer)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function
  ''' <summary>
  ''' Btrieve function GetLessThan() = 10
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="Lock_Bias">RecordLocks enumerator</param><returns></returns>
  Public Overridable Function btrGetLessThan(ByVal Key_nr As KeyName,
                                             ByVal Lock_Bias As RecordLocks) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim pKeyBuffer As IntPtr = Marshal.AllocHGlobal(pbKBL)
    VartoKB(pKeyBuffer, Key_nr)
    Dim iStat As Int16 = BTRCALL(CType(Lock_Bias + 10, Int16),
                                 Me.pvPB, pData, DataLength, pKeyBuffer, pbKBL, Key_nr)
    If iStat = 0 Then
      DBtoStruct(pData, DataLength)
      KBtoVar(pKeyBuffer, Key_nr)
    End If
    Marshal.FreeHGlobal(pKeyBuffer)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function

  ''' <summary>
  ''' Btrieve function GetLessThanOrEqual() = 11
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrGetLessThanOrEqual(ByVal Key_nr As KeyName,
                                                    ByVal ClientId() As Byte) As Int16
    Return btrGetLessThanOrEqual(Key_nr, RecordLocks.NoRecordLock, ClientId)
  End Function
  ''' <summary>
  ''' Btrieve function GetLessThanOrEqual() = 11
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param><returns></returns>
  Public Overridable Function btrGetLessThanOrEqual(ByVal Key_nr As KeyName) As Int16
    Return btrGetLessThanOrEqual(Key_nr, RecordLocks.NoRecordLock)
  End Function
  ''' <summary>
  ''' Btrieve function GetLessThanOrEqual() = 11
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="Lock_Bias">RecordLocks enumerator</param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrGetLessThanOrEqual(ByVal Key_nr As KeyName,
                                                    ByVal Lock_Bias As RecordLocks,
                                                    ByVal ClientId() As Byte) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim pKeyBuffer As IntPtr = Marshal.AllocHGlobal(pbKBL)
    VartoKB(pKeyBuffer, Key_nr)
    Dim iStat As Int16 = BTRCALLID(CType(Lock_Bias + 11, Int16),
                                   Me.pvPB, pData, DataLength, pKeyBuffer, pbKBL, Key_nr, ClientId)
    If iStat = 0 Then
      DBtoStruct(pData, DataLength)
      KBtoVar(pKeyBuffer, Key_nr)
    End If
    Marshal.FreeHGlobal(pKeyBuffer)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function
  ''' <summary>
  ''' Btrieve function GetLessThanOrEqual() = 11
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="Lock_Bias">RecordLocks enumerator</param><returns></returns>
  Public Overridable Function btrGetLessThanOrEqual(ByVal Key_nr As KeyName,
                                                    ByVal Lock_Bias As RecordLocks) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim pKeyBuffer As IntPtr = Marshal.AllocHGlobal(pbKBL)
    VartoKB(pKeyBuffer, Key_nr)
    Dim iStat As Int16 = BTRCALL(CType(Lock_Bias + 11, Int16),
                                 Me.pvPB, pData, DataLength, pKeyBuffer, pbKBL, Key_nr)
    If iStat = 0 Then
      DBtoStruct(pData, DataLength)
      KBtoVar(pKeyBuffer, Key_nr)
    End If
    Marshal.FreeHGlobal(pKeyBuffer)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function

  ''' <summary>
  ''' Btrieve function GetFirst() = 12
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrGetFirst(ByVal Key_nr As KeyName, ByVal ClientId() As Byte) As Int16
    Return btrGetFirst(Key_nr, RecordLocks.NoRecordLock, ClientId)
  End Function
  ''' <summary>
  ''' Btrieve function GetFirst() = 12
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param><returns></returns>
  Public Overridable Function btrGetFirst(ByVal Key_nr As KeyName) As Int16
    Return btrGetFirst(Key_nr, RecordLocks.NoRecordLock)
  End Function
  ''' <summary>
  ''' Btrieve function GetFirst() = 12
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="Lock_Bias">RecordLocks enumerator</param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrGetFirst(ByVal Key_nr As KeyName, ByVal Lock_Bias As RecordLocks,
                                          ByVal ClientId() As Byte) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim pKeyBuffer As IntPtr = Marshal.AllocHGlobal(pbKBL)
    ' GetFirst needs no search value, so the key buffer is not filled from Keys. It only receives
    ' the first key of index Key_nr, which KBtoVar copies back on success.
    Dim iStat As Int16 = BTRCALLID(CType(Lock_Bias + 12, Int16),
                                   Me.pvPB, pData, DataLength, pKeyBuffer, pbKBL, Key_nr, ClientId)
    If iStat = 0 Then
      DBtoStruct(pData, DataLength)
      KBtoVar(pKeyBuffer, Key_nr)
    End If
    Marshal.FreeHGlobal(pKeyBuffer)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function
  ''' <summary>
  ''' Btrieve function GetFirst() = 12
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="Lock_Bias">RecordLocks enumerator</param><returns></returns>
  Public Overridable Function btrGetFirst(ByVal Key_nr As KeyName,
                                          ByVal Lock_Bias As RecordLocks) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim pKeyBuffer As IntPtr = Marshal.AllocHGlobal(pbKBL)
    Dim iStat As Int16 = BTRCALL(CType(Lock_Bias + 12, Int16),
                                 Me.pvPB, pData, DataLength, pKeyBuffer, pbKBL, Key_nr)
    If iStat = 0 Then
      DBtoStruct(pData, DataLength)
      KBtoVar(pKeyBuffer, Key_nr)
    End If
    Marshal.FreeHGlobal(pKeyBuffer)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function

  ''' <summary>
  ''' Btrieve function GetLast() = 13
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrGetLast(ByVal Key_nr As KeyName, ByVal ClientId() As Byte) As Int16
    Return btrGetLast(Key_nr, RecordLocks.NoRecordLock, ClientId)
  End Function
  ''' <summary>
  ''' Btrieve function GetLast() = 13
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param><returns></returns>
  Public Overridable Function btrGetLast(ByVal Key_nr As KeyName) As Int16
    Return btrGetLast(Key_nr, RecordLocks.NoRecordLock)
  End Function
  ''' <summary>
  ''' Btrieve function GetLast() = 13
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="Lock_Bias">RecordLocks enumerator</param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrGetLast(ByVal Key_nr As KeyName, ByVal Lock_Bias As RecordLocks,
                                         ByVal ClientId() As Byte) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim pKeyBuffer As IntPtr = Marshal.AllocHGlobal(pbKBL)
    ' GetLast needs no search value either. The buffer only receives the last key of index Key_nr.
    Dim iStat As Int16 = BTRCALLID(CType(Lock_Bias + 13, Int16),
                                   Me.pvPB, pData, DataLength, pKeyBuffer, pbKBL, Key_nr, ClientId)
    If iStat = 0 Then
      DBtoStruct(pData, DataLength)
      KBtoVar(pKeyBuffer, Key_nr)
    End If
    Marshal.FreeHGlobal(pKeyBuffer)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function
  ''' <summary>
  ''' Btrieve function GetLast() = 13
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="Lock_Bias">RecordLocks enumerator</param><returns></returns>
  Public Overridable Function btrGetLast(ByVal Key_nr As KeyName,
                                         ByVal Lock_Bias As RecordLocks) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim pKeyBuffer As IntPtr = Marshal.AllocHGlobal(pbKBL)
    Dim iStat As Int16 = BTRCALL(CType(Lock_Bias + 13, Int16),
                                 Me.pvPB, pData, DataLength, pKeyBuffer, pbKBL, Key_nr)
    If iStat = 0 Then
      DBtoStruct(pData, DataLength)
      KBtoVar(pKeyBuffer, Key_nr)
    End If
    Marshal.FreeHGlobal(pKeyBuffer)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function

  ''' <summary>
  ''' Btrieve function GetStat() = 15
  ''' </summary><returns>Btrieve errorcode.</returns><remarks>See the Statistics region 
  ''' for properties holding the statistical information.</remarks>
  Public Overridable Function btrGetStat() As Int16
    ' The reply holds the 16-byte file spec and a 16-byte spec for each of the 37 key segments.
    Dim DataLength As Int16 = 608
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim pKeyBuffer As IntPtr = Marshal.AllocHGlobal(pbKBL)
    Dim iStat As Int16 = BTRCALL(15, Me.pvPB, pData, DataLength,
                                 pKeyBuffer, pbKBL, -1)
    ' Only the first 10 returned bytes are read: record length and page size as Int16 at offsets 0
    ' and 2, index count and file version as single bytes at 4 and 5, and record count as Int32 at
    ' 6. On a non-zero status, StatInformation keeps its earlier values.
    If iStat = 0 Then pvStatInfo.RecordLength = Cmmn_ReadInt16(pData, 0)
    If iStat = 0 Then pvStatInfo.PageSize = Cmmn_ReadInt16(pData, 2)
    If iStat = 0 Then pvStatInfo.NrOfIndexes = Cmmn_ReadByte(pData, 4)
    If iStat = 0 Then pvStatInfo.FileVersion = Cmmn_ReadByte(pData, 5)
    If iStat = 0 Then pvStatInfo.RecordCount = Cmmn_ReadInt32(pData, 6)
    Marshal.FreeHGlobal(pKeyBuffer)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function

  ''' <summary>
  ''' Btrieve function SetDirectory() = 17
  ''' </summary>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrSetDirectory(ByVal ClientId() As Byte) As Int16
    ' The directory is sent zero-terminated: Length + 1 bytes with the last one set to 0. An empty
    ' Directory sends a single zero byte.
    Dim pDirectory As IntPtr = Marshal.AllocHGlobal(Me.pvDirectory.Length + 1)
    Marshal.Copy(Encoding.Default.GetBytes(Me.pvDirectory), _
                 0, pDirectory, Me.pvDirectory.Length)
    Cmmn_WriteByte(pDirectory, Me.pvDirectory.Length, 0)
    Dim iStat As Int16 = BTRCALLID(17, Nothing, System.IntPtr.Zero, 0, pDirectory, 0, 0, ClientId)
    Marshal.FreeHGlobal(pDirectory)
    Return iStat
  End Function
  ''' <summary>
  ''' Btrieve function SetDirectory() = 17
  ''' </summary><returns></returns>
  Public Overridable Function btrSetDirectory() As Int16
    Dim pDirectory As IntPtr = Marshal.AllocHGlobal(Me.pvDirectory.Length + 1)
    Marshal.Copy(Encoding.Default.GetBytes(Me.pvDirectory), 0, pDirectory, Me.pvDirectory.Length)
    Cmmn_WriteByte(pDirectory, Me.pvDirectory.Length, 0)
    Dim iStat As Int16 = BTRCALL(17, Nothing, System.IntPtr.Zero, 0, pDirectory, 0, 0)
    Marshal.FreeHGlobal(pDirectory)
    Return iStat
  End Function

  ''' <summary>
  ''' Btrieve function GetDirectory() = 18
  ''' </summary>
  ''' <param name="Disk_Drive_nr">Nummer of a disk drive</param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrGetDirectory(ByVal Disk_Drive_nr As Int16, ByVal ClientId() As Byte) As Int16
    Dim pDirectory As IntPtr = Marshal.AllocHGlobal(Me.pbKBL)
    ' The engine writes a zero-terminated path into the 255-byte buffer, and PtrToStringAnsi reads
    ' it up to that zero. Directory changes only when the status is 0.
    Dim iStat As Int16 = BTRCALLID(18, Nothing, System.IntPtr.Zero, 0, pDirectory, Me.pbKBL,
                                   Disk_Drive_nr, ClientId)
    'Copy Btrieve struct to Lynx 
    If iStat = 0 Then pvDirectory = Marshal.PtrToStringAnsi(pDirectory)
    Marshal.FreeHGlobal(pDirectory)
    Return iStat
  End Function
  ''' <summary>
  ''' Btrieve function GetDirectory() = 18
  ''' </summary>
  ''' <param name="Disk_Drive_nr">Nummer of a disk drive</param><returns></returns>
  Public Overridable Function btrGetDirectory(ByVal Disk_Drive_nr As Int16) As Int16
    Dim pDirectory As IntPtr = Marshal.AllocHGlobal(Me.pbKBL)
    Dim iStat As Int16 = BTRCALL(18, Nothing, System.IntPtr.Zero, 0, pDirectory, Me.pbKBL,
                                 Disk_Drive_nr)
    'Copy Btrieve struct to Lynx 
    If iStat = 0 Then pvDirectory = Marshal.PtrToStringAnsi(pDirectory)
    Marshal.FreeHGlobal(pDirectory)
    Return iStat
  End Function

  ''' <summary>
  ''' Btrieve funtion GetPosition() = 22
  ''' </summary>
  ''' <param name="Position"></param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrGetPosition(ByRef Position As IntPtr,
                                             ByVal ClientId() As Byte) As Int16
    Dim DataLength As Int16 = 4
    ' Position must point to at least 4 writable bytes, where the engine stores the 4-byte
    ' position of the current record. The pointer itself is not changed, so the caller allocates
    ' and frees that memory.
    Return BTRCALLID(22, Me.pvPB, Position, DataLength, System.IntPtr.Zero, 0, 0, ClientId)
  End Function
  ''' <summary>
  ''' Btrieve funtion GetPosition() = 22
  ''' </summary>
  ''' <param name="Position"></param><returns></returns>
  '''<remarks>This Function can be used to retrieve a bookmark.</remarks>
  Public Overridable Function btrGetPosition(ByRef Position As IntPtr) As Int16
    Dim DataLength As Int16 = 4
    Return BTRCALL(22, Me.pvPB, Position, DataLength, System.IntPtr.Zero, 0, 0)
  End Function

  ''' <summary>
  ''' Btrieve funtion GetDirectRecord() = 23
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="Position">The current Position to record from 
  ''' a earlier stored bookmark</param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrGetDirectRecord(ByVal Key_nr As KeyName, ByVal Position As IntPtr,
                                                 ByVal ClientId() As Byte) As Int16
    Return btrGetDirectRecord(Key_nr, Position, RecordLocks.NoRecordLock, ClientId)
  End Function
  ''' <summary>
  ''' Btrieve funtion GetDirectRecord() = 23
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="Position">The current Position to record from 
  ''' a earlier stored bookmark</param><returns></returns>
  Public Overridable Function btrGetDirectRecord(ByVal Key_nr As KeyName, ByVal Position As IntPtr) As Int16
    Return btrGetDirectRecord(Key_nr, Position, RecordLocks.NoRecordLock)
  End Function
  ''' <summary>
  ''' Btrieve funtion GetDirectRecord() = 23
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="Position">The current Position to record from 
  ''' a earlier stored bookmark</param>
  ''' <param name="Lock_Bias">RecordLocks enumerator</param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrGetDirectRecord(ByVal Key_nr As KeyName, ByVal Position As IntPtr,
                                                 ByVal Lock_Bias As RecordLocks,
                                                 ByVal ClientId() As Byte) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    ' The position goes in the first 4 bytes of the data buffer, and the returned record then
    ' overwrites it. Position must point to the 4 bytes filled by btrGetPosition. Key_nr picks the
    ' index that becomes current for later GetNext or GetPrevious calls.
    Cmmn_WriteInt32(pData, 0, Cmmn_ReadInt32(Position, 0))
    Dim iStat As Int16 = BTRCALLID(CType(Lock_Bias + 23, Int16),
                                   Me.pvPB, pData, DataLength, System.IntPtr.Zero, 0, Key_nr, ClientId)
    If iStat = 0 Then DBtoStruct(pData, DataLength)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function
  ''' <summary>
  ''' Btrieve funtion GetDirectRecord() = 23
  ''' </summary>
  ''' <param name="Key_nr">Keyname or (int32)Key number</param>
  ''' <param name="Position">The current Position to record from 
  ''' a earlier stored bookmark</param>
  ''' <param name="Lock_Bias">RecordLocks enumerator</param><returns></returns>
  Public Overridable Function btrGetDirectRecord(ByVal Key_nr As KeyName, ByVal Position As IntPtr,
                                                 ByVal Lock_Bias As RecordLocks) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Cmmn_WriteInt32(pData, 0, Cmmn_ReadInt32(Position, 0))
    Dim iStat As Int16 = BTRCALL(CType(Lock_Bias + 23, Int16),
                                 Me.pvPB, pData, DataLength, System.IntPtr.Zero, 0, Key_nr)
    If iStat = 0 Then DBtoStruct(pData, DataLength)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function

  ''' <summary>
  ''' Btrieve function StepNext() = 24
  ''' </summary>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrStepNext(ByVal ClientId() As Byte) As Int16
    Return btrStepNext(RecordLocks.NoRecordLock, ClientId)
  End Function
  ''' <summary>
  ''' Btrieve function StepNext() = 24
  ''' </summary><returns></returns>
  Public Overridable Function btrStepNext() As Int16
    Return btrStepNext(RecordLocks.NoRecordLock)
  End Function
  ''' <summary>
  ''' Btrieve function StepNext() = 24
  ''' </summary>
  ''' <param name="Lock_Bias">RecordLocks enumerator</param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrStepNext(ByVal Lock_Bias As RecordLocks,
                                          ByVal ClientId() As Byte) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    ' Step operations move in physical order, not along an index. That is why no key buffer is
    ' passed and the key number is 0.
    Dim iStat As Int16 = BTRCALLID(CType(Lock_Bias + 24, Int16), Me.pvPB,
                                   pData, DataLength, System.IntPtr.Zero, 0, 0, ClientId)
    If iStat = 0 Then DBtoStruct(pData, DataLength)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function
  ''' <summary>
  ''' Btrieve function StepNext() = 24
  ''' </summary>
  ''' <param name="Lock_Bias">RecordLocks enumerator</param><returns></returns>
  Public Overridable Function btrStepNext(ByVal Lock_Bias As RecordLocks) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim iStat As Int16 = BTRCALL(CType(Lock_Bias + 24, Int16), Me.pvPB,
                                 pData, DataLength, System.IntPtr.Zero, 0, 0)
    If iStat = 0 Then DBtoStruct(pData, DataLength)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function

  ''' <summary>
  ''' Btrieve function Unlock() = 27
  ''' </summary>
  ''' <param name="UnlockKey">Unlock enumerator</param>
  ''' <param name="Position"></param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrUnlock(ByVal UnlockKey As Unlock, ByVal Position As System.IntPtr,
                                        ByVal ClientId() As Byte) As Int16
    Dim DataLength As Int16
    ' A non-zero Position sends 4 bytes, which the OneRecordFromMultipleRecordLock variant (-1)
    ' needs to name the record. With no position, no data is sent.
    If Position = IntPtr.Zero Then
      DataLength = 0
    Else
      DataLength = 4
    End If
    ' The unlock variant is passed as the key number; only -1 uses the position sent in the data
    ' buffer.
    Return BTRCALLID(27, Me.pvPB, Position, DataLength, System.IntPtr.Zero, 0,
                     CType(UnlockKey, Int16), ClientId)
  End Function
  ''' <summary>
  ''' Btrieve function Unlock() = 27
  ''' </summary>
  ''' <param name="UnlockKey">Unlock enumerator</param>
  ''' <param name="Position"></param><returns></returns>
  Public Overridable Function btrUnlock(ByVal UnlockKey As Unlock,
                                        ByVal Position As System.IntPtr) As Int16
    Dim DataLength As Int16
    If Position = IntPtr.Zero Then
      DataLength = 0
    Else
      DataLength = 4
    End If
    Return BTRCALL(27, Me.pvPB, Position, DataLength, System.IntPtr.Zero, 0,
                   CType(UnlockKey, Int16))
  End Function

  ''' <summary>
  ''' Btrieve function ClearOwner = 30
  ''' </summary>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrClearOwner(ByVal ClientId() As Byte) As Int16
    Dim DataLength As Int16 = 0
    Return BTRCALLID(30, Me.pvPB, System.IntPtr.Zero, DataLength, System.IntPtr.Zero,
                     0, 0, ClientId)
  End Function
  ''' <summary>
  ''' Btrieve function ClearOwner = 30
  ''' </summary><returns></returns>
  Public Overridable Function btrClearOwner() As Int16
    Dim DataLength As Int16 = 0
    Return BTRCALL(30, Me.pvPB, System.IntPtr.Zero, DataLength, System.IntPtr.Zero,
                   0, 0)
  End Function

  ''' <summary>
  ''' Btrieve function StepFirst() = 33
  ''' </summary>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrStepFirst(ByVal ClientId() As Byte) As Int16
    Return btrStepFirst(RecordLocks.NoRecordLock, ClientId)
  End Function
  ''' <summary>
  ''' Btrieve function StepFirst() = 33
  ''' </summary><returns></returns>
  Public Overridable Function btrStepFirst() As Int16
    Return btrStepFirst(RecordLocks.NoRecordLock)
  End Function
  ''' <summary>
  ''' Btrieve function StepFirst() = 33
  ''' </summary>
  ''' <param name="Lock_Bias">RecordLocks enumerator</param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrStepFirst(ByVal Lock_Bias As RecordLocks,
                                           ByVal ClientId() As Byte) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim iStat As Int16 = BTRCALLID(CType(Lock_Bias + 33, Int16),
                                   Me.pvPB, pData, DataLength, System.IntPtr.Zero, 0, 0, ClientId)
    If iStat = 0 Then DBtoStruct(pData, DataLength)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function
  ''' <summary>
  ''' Btrieve function StepFirst() = 33
  ''' </summary>
  ''' <param name="Lock_Bias">RecordLocks enumerator</param><returns></returns>
  Public Overridable Function btrStepFirst(ByVal Lock_Bias As RecordLocks) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim iStat As Int16 = BTRCALL(CType(Lock_Bias + 33, Int16),
                                 Me.pvPB, pData, DataLength, System.IntPtr.Zero, 0, 0)
    If iStat = 0 Then DBtoStruct(pData, DataLength)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function

  ''' <summary>
  ''' Btrieve function StepLast() = 34
  ''' </summary>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrStepLast(ByVal ClientId() As Byte) As Int16
    Return btrStepLast(RecordLocks.NoRecordLock, ClientId)
  End Function
  ''' <summary>
  ''' Btrieve function StepLast() = 34
  ''' </summary><returns></returns>
  Public Overridable Function btrStepLast() As Int16
    Return btrStepLast(RecordLocks.NoRecordLock)
  End Function
  ''' <summary>
  ''' Btrieve function StepLast() = 34
  ''' </summary>
  ''' <param name="Lock_Bias">RecordLocks enumerator</param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrStepLast(ByVal Lock_Bias As RecordLocks,
                                          ByVal ClientId() As Byte) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim iStat As Int16 = BTRCALLID(CType(Lock_Bias + 34, Int16), Me.pvPB,
                                   pData, DataLength, System.IntPtr.Zero, 0, 0, ClientId)
    If iStat = 0 Then DBtoStruct(pData, DataLength)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function
  ''' <summary>
  ''' Btrieve function StepLast() = 34
  ''' </summary>
  ''' <param name="Lock_Bias">RecordLocks enumerator</param><returns></returns>
  Public Overridable Function btrStepLast(ByVal Lock_Bias As RecordLocks) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim iStat As Int16 = BTRCALL(CType(Lock_Bias + 34, Int16), Me.pvPB,
                                 pData, DataLength, System.IntPtr.Zero, 0, 0)
    If iStat = 0 Then DBtoStruct(pData, DataLength)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function

  ''' <summary>
  ''' Btrieve function StepPrevious() = 35
  ''' </summary>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrStepPrevious(ByVal ClientId() As Byte) As Int16
    Return btrStepPrevious(RecordLocks.NoRecordLock, ClientId)
  End Function
  ''' <summary>
  ''' Btrieve function StepPrevious() = 35
  ''' </summary><returns></returns>
  Public Overridable Function btrStepPrevious() As Int16
    Return btrStepPrevious(RecordLocks.NoRecordLock)
  End Function
  ''' <summary>
  ''' Btrieve function StepPrevious() = 35
  ''' </summary>
  ''' <param name="Lock_Bias">RecordLocks enumerator</param>
  ''' <param name="ClientId">Bytes 0-15 set as a GUID or use TransationId 
  ''' from bytes 0-9</param><returns></returns>
  Public Overridable Function btrStepPrevious(ByVal Lock_Bias As RecordLocks,
                                              ByVal ClientId() As Byte) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim iStat As Int16 = BTRCALLID(CType(Lock_Bias + 35, Int16), Me.pvPB,
                                   pData, DataLength, System.IntPtr.Zero, 0, 0, ClientId)
    If iStat = 0 Then DBtoStruct(pData, DataLength)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function
  ''' <summary>
  ''' Btrieve function StepPrevious() = 35
  ''' </summary>
  ''' <param name="Lock_Bias">RecordLocks enumerator</param><returns></returns>
  Public Overridable Function btrStepPrevious(ByVal Lock_Bias As RecordLocks) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim iStat As Int16 = BTRCALL(CType(Lock_Bias + 35, Int16), Me.pvPB,
                                 pData, DataLength, System.IntPtr.Zero, 0, 0)
    If iStat = 0 Then DBtoStruct(pData, DataLength)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function

  'BtrInsertExtended = 40
  Public Overridable Function btrInsertExtended(ByVal Key_nr As KeyName,
                                                ByVal ClientId() As Byte) As Int16
    ' The extended buffer holds a 2-byte row count, then each row as a 2-byte length followed by
    ' its 506-byte record. That gives 508 bytes per row plus 2. Example: 3 rows need 3 × 508 + 2 =
    ' 1526 bytes. The total has to fit in an Int16: 64 rows (32514) fit, 65 rows (33022) do not.
    ' Fields_ext must be set before this is called, because its Length is read here.
    Dim DataLength As Int16 = ((508 * Me.pvFieldsExtr.Length) + 2)
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim pKeyBuffer As IntPtr = Marshal.AllocHGlobal(pbKBL)
    VartoDB_ext(pData)
    Dim iStat As Int16 = BTRCALLID(40, Me.pvPB, pData, DataLength, pKeyBuffer,
                                   pbKBL, Key_nr, ClientId)
    'Copy the current position back to user variable
    If Key_nr >= 0 AndAlso iStat = 0 Then KBtoVar(pKeyBuffer, Key_nr)
    ' AmountInserted is read from the first two bytes of the buffer whatever the status, so it is
    ' overwritten after a failed call too.
    Me.pvStatExt.AmountInserted = Cmmn_ReadInt16(pData, 0)
    'Free the struct
    Marshal.FreeHGlobal(pKeyBuffer)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function
  'BtrInsertExtended = 40
  Public Overridable Function btrInsertExtended(ByVal Key_nr As KeyName) As Int16
    Dim DataLength As Int16 = ((508 * Me.pvFieldsExtr.Length) + 2)
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim pKeyBuffer As IntPtr = Marshal.AllocHGlobal(pbKBL)
    VartoDB_ext(pData)
    Dim iStat As Int16 = BTRCALL(40, Me.pvPB, pData, DataLength, pKeyBuffer,
                                 pbKBL, Key_nr)
    'Copy the current position back to user variable
    If Key_nr >= 0 AndAlso iStat = 0 Then KBtoVar(pKeyBuffer, Key_nr)
    Me.pvStatExt.AmountInserted = Cmmn_ReadInt16(pData, 0)
    'Free the struct
    Marshal.FreeHGlobal(pKeyBuffer)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function

  'BtrGetByPercentage = 44
  Public Overridable Function btrGetByPercentage(ByVal Key_nr As KeyName, ByVal Percentage As Int16,
                                                 ByVal ClientId() As Byte) As Int16
    Return btrGetByPercentage(Key_nr, Percentage, RecordLocks.NoRecordLock, ClientId)
  End Function
  Public Overridable Function btrGetByPercentage(ByVal Key_nr As KeyName,
                                                 ByVal Percentage As Int16) As Int16
    Return btrGetByPercentage(Key_nr, Percentage, RecordLocks.NoRecordLock)
  End Function
  Public Overridable Function btrGetByPercentage(ByVal Key_nr As KeyName, ByVal Percentage As Int16,
                                                 ByVal Lock_Bias As RecordLocks,
                                                 ByVal ClientId() As Byte) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    ' The percentage goes in the first two bytes of the data buffer, and the returned record
    ' overwrites it. Key_nr picks the index along which the percentage is measured.
    Cmmn_WriteInt16(pData, 0, Percentage)
    Dim iStat As Int16 = BTRCALLID(CType(Lock_Bias + 44, Int16),
                                   Me.pvPB, pData, DataLength, System.IntPtr.Zero, 0, Key_nr, ClientId)
    If iStat = 0 Then DBtoStruct(pData, DataLength)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function
  Public Overridable Function btrGetByPercentage(ByVal Key_nr As KeyName, ByVal Percentage As Int16,
                                                 ByVal Lock_Bias As RecordLocks) As Int16
    Dim DataLength As Int16 = 506
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Cmmn_WriteInt16(pData, 0, Percentage)
    Dim iStat As Int16 = BTRCALL(CType(Lock_Bias + 44, Int16),
                                 Me.pvPB, pData, DataLength, System.IntPtr.Zero, 0, Key_nr)
    If iStat = 0 Then DBtoStruct(pData, DataLength)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function

  'BtrFindPercentage = 45
  Public Overridable Function btrFindPercentage(ByVal Key_nr As KeyName, ByRef Percentage As Int16,
                                                ByVal ClientId() As Byte) As Int16
    Dim DataLength As Int16 = 4
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim pKeyBuffer As IntPtr = Marshal.AllocHGlobal(pbKBL)
    ' The key buffer, filled from Keys, names the record whose position is measured. Percentage is
    ' assigned only on status 0 and keeps the caller's value otherwise.
    VartoKB(pKeyBuffer, Key_nr)
    Dim iStat As Int16 = BTRCALLID(45, Me.pvPB, pData, DataLength, pKeyBuffer,
                                   pbKBL, Key_nr, ClientId)
    If iStat = 0 Then Percentage = Cmmn_ReadInt16(pData, 0)
    Marshal.FreeHGlobal(pKeyBuffer)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function
  Public Overridable Function btrFindPercentage(ByVal Key_nr As KeyName, ByRef Percentage As Int16) As Int16
    Dim DataLength As Int16 = 4
    Dim pData As IntPtr = Marshal.AllocHGlobal(DataLength)
    Dim pKeyBuffer As IntPtr = Marshal.AllocHGlobal(pbKBL)
    VartoKB(pKeyBuffer, Key_nr)
    Dim iStat As Int16 = BTRCALL(45, Me.pvPB, pData, DataLength, pKeyBuffer,
                                 pbKBL, Key_nr)
    If iStat = 0 Then Percentage = Cmmn_ReadInt16(pData, 0)
    Marshal.FreeHGlobal(pKeyBuffer)
    Marshal.FreeHGlobal(pData)
    Return iStat
  End Function

#End Region

End Class

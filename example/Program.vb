''' <summary>
''' Main copies the empty GLBUIDAS.LXD into a new temporary folder and opens a tblGLBUIDAS over that
''' copy. It then inserts three records, each by filling Fields and calling btrInsert. Next it walks
''' Idx2 with btrGetFirst and then btrGetNext until the status is no longer 0, printing each record
''' through the table's fld properties. The table has to be open before the inserts, and it is
''' closed before the folder and its copy are deleted.
''' </summary>
Module Program
  Sub Main()
    ' The table on a fresh copy of the empty GLBUIDAS.LXD in a new temporary folder.
    Dim sFolder As String = Directory.CreateTempSubdirectory().FullName
    File.Copy(Path.Combine(AppContext.BaseDirectory, "GLBUIDAS.LXD"),
              Path.Combine(sFolder, "GLBUIDAS.LXD"))
    Dim oTable As New tblGLBUIDAS(sFolder)
    Console.WriteLine("btrOpen: " & oTable.btrOpen(tblGLBUIDAS.OpenModes.Normal))
    For Each sSource As String In {"ORDERS", "CUSTOMERS", "INVOICES"}
      ' ORDERS gives code ORD, id 6 and state 6 Mod 3 = 0. CUSTOMERS gives CUS, 9 and 0. INVOICES
      ' gives INV, 8 and 2. All three share one domain, so Idx2 orders them by table name.
      oTable.Fields = New tblGLBUIDAS.FieldsClass With {
        .fldSourceDomainUid = "DOMAIN-A", .fldSourcePointerTable = sSource,
        .fldSourcePointerCd = sSource.Substring(0, 3), .fldSourcePointerId = sSource.Length,
        .fldUID = Guid.NewGuid, .fldStateCd = sSource.Length Mod 3,
        .fldRemark = "Remark on " & sSource.ToLower}
      Console.WriteLine("btrInsert " & sSource & ": " & oTable.btrInsert(tblGLBUIDAS.KeyName.Idx2))
    Next
    ' Along Idx2 (source domain, table, code, id, UID) until status 9, the end of the key path.
    Dim iStat As Int16 = oTable.btrGetFirst(tblGLBUIDAS.KeyName.Idx2)
    Console.WriteLine("btrGetFirst: " & iStat)
    While iStat = 0
      Console.WriteLine("  " & String.Join(" | ", oTable.fldSourceDomainUid,
                                           oTable.fldSourcePointerTable, oTable.fldSourcePointerCd,
                                           oTable.fldSourcePointerId, oTable.fldUID,
                                           "state " & oTable.fldStateCd, oTable.fldRemark))
      iStat = oTable.btrGetNext(tblGLBUIDAS.KeyName.Idx2)
      Console.WriteLine("btrGetNext: " & iStat)
    End While
    Console.WriteLine("btrClose: " & oTable.btrClose())
    Directory.Delete(sFolder, True)
  End Sub
End Module

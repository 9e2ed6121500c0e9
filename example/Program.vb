' What a calling window does with the library: for each store it records two submissions, marks
' one sent and gives it a receipt, gives the other an error, fills a ListView with the log and
' prints each row's cells. The app folder is this program's own, or the first argument.
Module Program

  Sub Main(Args As String())
    Dim App As String = If(Args.Length > 0, Args(0), Application.StartupPath)
    Dim Senders As New Dictionary(Of Integer, String) From {{1, "Example Ltd"}}
    For Each Store As cDataAccess In New cDataAccess() {New XMLSubData(App), New AccessSubData(App)}
      Console.WriteLine(Store.GetType().Name)
      Dim Sent As String = Store.CreateRecord("1", "VAT", "C:\Returns\vat.xml", "REF-1", "IRMARK1", "", "", "", "", "")
      Dim Failed As String = Store.CreateRecord("1", "RTI", "C:\Returns\rti.xml", "REF-2", "IRMARK2", "", "", "", "", "")
      Store.SaveCorrelation(Sent, "CORR-" & Sent)
      Store.SaveReceipt(Sent, "C:\Returns\vat-receipt.xml")
      Store.SaveError(Failed, "C:\Returns\rti-error.xml")
      Dim LV As New ListView
      Store.FillLVListSubRecs(Senders, LV, SubStat.NULL, "", "", "", "", False, False)
      For Each Row As ListViewItem In LV.Items
        Console.WriteLine("  " & String.Join(" | ", Row.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(S) S.Text)))
      Next
      Store.Close()
    Next
  End Sub

End Module

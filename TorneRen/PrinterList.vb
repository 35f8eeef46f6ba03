''' <summary>
''' Holds a titled array of printer records, each storing name, size, port, driver, location and
''' comment.
''' </summary>
Friend Class PrinterList
   Friend Title As String
   Friend Printers() As PrinterRecord

   Friend Structure PrinterRecord
      Dim Name As String
      Dim Size As Long
      Dim Port As String
      Dim Driver As String
      Dim Location As String
      Dim Comment As String
   End Structure
End Class

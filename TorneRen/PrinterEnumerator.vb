' Lists printer names through the spooler's EnumPrinters call at level 4, then copies each name
' out of the raw buffer with lstrlen and lstrcpy. Both routines grow an Int32 buffer in 1024-byte
' steps until the call succeeds or needs no more space. They then read every third Int32 as a name
' pointer, since each level-4 record holds a name pointer, a server pointer and an attributes
' value. Failures, and empty results unless NullResultOK is set, are thrown as
' GeneralPurposeException and passed to ReportError with the stored position plus 1000.
Imports Microsoft.VisualBasic.ControlChars

Friend Module PrinterEnumerator
   Private Const PRINTER_ENUM_CONNECTIONS As Int32 = &H4
   Private Const PRINTER_ENUM_LOCAL As Int32 = &H2
   Private Const PRINTER_ENUM_SHARED As Int32 = &H10
   Private Const PRINTER_ENUM_NETWORK As Int32 = &H40

   Private Structure PrinterInfo
      Dim Name As String
      Dim Port As String
      Dim Size As Long
   End Structure

   ''' <summary>
   ''' The A aliases work on ANSI strings, and lstrlen takes a raw pointer read from the buffer and
   ''' returns the name length.
   ''' </summary>
   Private Declare Function lstrlen Lib "kernel32" Alias "lstrlenA" (ByVal lpString As Int32) As Int32
   Private Declare Function lstrcpy Lib "kernel32" Alias "lstrcpyA" (ByVal lpString1 As String, ByVal lpString2 As Int32) As Int32
   Private Declare Function EnumPrinters Lib "winspool.drv" Alias "EnumPrintersA" (ByVal flags As Int32, ByVal name As String, ByVal Level As Int32, ByRef pPrinterEnum As Int32, ByVal cbBuf As Int32, ByRef pcbNeeded As Int32, ByRef pcReturned As Int32) As Int32

   ''' <summary>
   ''' Leaves index 0 of sPrinters empty, so names start at index 1, and cuts each name to 50
   ''' characters. With PRINTER_ENUM_NAME set in Flags, only local printers are asked for and names
   ''' beginning with "AUTO " in any case are dropped. Otherwise connections and local printers are
   ''' listed and every name is kept.
   ''' </summary>
   Friend Sub GetPrinters(ByRef sPrinters() As String, ByVal Flags As PrintJobStore.PrinterFlags, Optional ByVal NullResultOK As Boolean = False)
      ProgramState.ErrorHandler.intLastKnownPositionNumber = 70100000
      Dim intPosition As Integer = ProgramState.ErrorHandler.intLastKnownPositionNumber

      Dim iRetval As Int32, i As Int32
      Dim cbNeeded As Int32
      Dim numPrinters As Int32
      Dim cbBuffer As Int32
      Dim PrinterInfoBuffer() As Int32
      Dim iCopied As Int32

      Try
         cbBuffer = 2048
         Do
            ' cbBuffer / 4 is rounded on assignment, so 2048 bytes gives Int32 indices 0 to 512.
            ReDim PrinterInfoBuffer(cbBuffer / 4)
            If (Flags And PrintJobStore.PrinterFlags.PRINTER_ENUM_NAME) = PrintJobStore.PrinterFlags.PRINTER_ENUM_NAME Then
               iRetval = EnumPrinters(PRINTER_ENUM_LOCAL, 1, 4, PrinterInfoBuffer(0), cbBuffer, cbNeeded, numPrinters)
            Else
               iRetval = EnumPrinters(PRINTER_ENUM_CONNECTIONS Or PRINTER_ENUM_LOCAL, vbNullString, 4, PrinterInfoBuffer(0), cbBuffer, cbNeeded, numPrinters)
            End If
            ' Worked case: with cbBuffer 2048 and cbNeeded 3000, the buffer grows to 3072. The
            ' loop then repeats, because 3000 is not below 2048, and the next call can succeed.
            ' Larger needs take one 1024-byte step per pass.
            If Not iRetval And cbNeeded > cbBuffer Then cbBuffer = cbBuffer + 1024
            ' A cbNeeded of zero leaves the loop at once, before the exit condition is checked.
            If cbNeeded = 0 Then Exit Do
         Loop Until iRetval = 1 Or cbNeeded < cbBuffer - 1024
         If iRetval = 0 Then Throw New GeneralPurposeException("Error enumerating printers")
         ' A nonzero numPrinters counts as true, so any returned entry takes this branch.
         If numPrinters Then
            ReDim sPrinters(0)
            For i = 0 To numPrinters - 1
               ' Entry i's name pointer sits at Int32 index i * 3, and Space sizes the string to
               ' the name length before lstrcpy fills it.
               Dim name As String = Space(lstrlen(PrinterInfoBuffer(i * 3)))
               iCopied = lstrcpy(name, PrinterInfoBuffer(i * 3))
               ' A name is kept when it does not begin with "AUTO " or when PRINTER_ENUM_NAME is
               ' not set.
               If Not (UCase(Left(name, 5)) = "AUTO ") Or (Flags And PrintJobStore.PrinterFlags.PRINTER_ENUM_NAME) <> PrintJobStore.PrinterFlags.PRINTER_ENUM_NAME Then
                  ReDim Preserve sPrinters(UBound(sPrinters) + 1)
                  sPrinters(UBound(sPrinters)) = Left(name, 50)
               End If
            Next i
         Else
            ' With NullResultOK set, an empty result leaves sPrinters as the caller passed it.
            If Not NullResultOK Then
               If (Flags And PrintJobStore.PrinterFlags.PRINTER_ENUM_NAME) = PrintJobStore.PrinterFlags.PRINTER_ENUM_NAME Then
                  Throw New GeneralPurposeException("Print Tracker didn't find any Local Printers")
               Else
                  Throw New GeneralPurposeException("Print Tracker didn't find any Printers")
               End If
            End If
         End If
      Catch ex As Exception
         ReportError(ex, ErrorRoutines.enuRouting.Standard, CStr(intPosition + 1000))
      End Try
   End Sub

   ''' <summary>
   ''' Runs the same growth loop as GetPrinters but starts at 1 KB and always asks for connections
   ''' and local printers. It fills sPrinters from index 0 with exactly numPrinters names, kept at
   ''' full length.
   ''' </summary>
   Friend Sub GetLocalPrinters(ByRef sPrinters() As String, Optional ByVal NullResultOK As Boolean = False)
      ProgramState.ErrorHandler.intLastKnownPositionNumber = 70200000
      Dim intPosition As Integer = ProgramState.ErrorHandler.intLastKnownPositionNumber

      Dim iRetval As Int32, i As Int32
      Dim cbNeeded As Int32
      Dim numPrinters As Int32
      Dim cbBuffer As Int32
      Dim PrinterInfoBuffer() As Int32
      Dim iCopied As Int32

      Try
         cbBuffer = 1024 ' Start with 1Kb buffer
         Do
            ReDim PrinterInfoBuffer(cbBuffer / 4)
            iRetval = EnumPrinters(PRINTER_ENUM_CONNECTIONS Or PRINTER_ENUM_LOCAL, vbNullString, 4, PrinterInfoBuffer(0), cbBuffer, cbNeeded, numPrinters)
            If Not iRetval And cbNeeded > cbBuffer Then cbBuffer = cbBuffer + 1024
            If cbNeeded = 0 Then Exit Do
         Loop Until iRetval = 1 Or cbNeeded < cbBuffer - 1024
         If iRetval = 0 Then Throw New GeneralPurposeException("Error enumerating local printers")
         If numPrinters Then
            ReDim sPrinters(numPrinters - 1)
            For i = 0 To numPrinters - 1
               Dim name As String = Space(lstrlen(PrinterInfoBuffer(i * 3)))
               iCopied = lstrcpy(name, PrinterInfoBuffer(i * 3))
               sPrinters(i) = name
            Next i
         Else
            If Not NullResultOK Then
               Throw New GeneralPurposeException("Print Tracker didn't find any Local Printers")
            End If
         End If
      Catch ex As Exception
         ReportError(ex, ErrorRoutines.enuRouting.Standard, CStr(intPosition + 1000))
      End Try
   End Sub
End Module

''' <summary>
''' Forwards an exception, its routing and the extra text, together with the current Err object, to
''' the program-wide error handler.
''' </summary>
Module ErrorReporter
   Public Sub ReportError(ByVal ex As Exception, ByVal Routing As ErrorRoutines.enuRouting, ByRef strAdditionalInfo As String)
      ProgramState.ErrorHandler.MainErrorHandler(Err, ex, strAdditionalInfo, Routing)
   End Sub
End Module

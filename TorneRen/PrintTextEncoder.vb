' Builds a copy of a string in which five punctuation characters are swapped for substitute
' characters, one character at a time, and all other characters are copied unchanged. A position
' marker is stored in the shared error handler before the loop, and any runtime error resumes at
' the following statement.
Imports System.Security.Cryptography

Imports System.Data.OleDb

Friend Class PrintTextEncoder
   Private Enum PrintFlags
      Flag1 = 1
      Flag2 = 2
      Flag3 = 4
      Flag4 = 8
      Flag5 = 16
   End Enum

   Private m_Flags As PrintFlags
   Private m_Command As New OleDbCommand

   ''' <summary>
   ''' Example: "a.b!" becomes "aºbæ". For an empty input the loop never runs, so strOut stays
   ''' unassigned and Nothing is returned.
   ''' </summary>
   Friend Function EncodeSpecialChars(ByVal strIn As String) As String
      Dim strOut As String
      Dim intLen As Integer
      Dim i As Integer
      Dim strKey As String = "KEY_PLACEHOLDER"

      On Error GoTo Skip
      ProgramState.ErrorHandler.intLastKnownPositionNumber = 42200000
      intLen = Len(strIn)
      For i = 1 To intLen
         Select Case Mid(strIn, i, 1)
            Case "!"
               strOut = strOut & "æ"
            Case "."
               strOut = strOut & "º"
            Case "`"
               strOut = strOut & "ª"
            Case "["
               strOut = strOut & "Æ"
            Case "]"
               strOut = strOut & "¬"
            Case Else
               strOut = strOut & Mid(strIn, i, 1)
            End Select
      Next
      EncodeSpecialChars = strOut
      Exit Function
Skip:
      Resume Next
   End Function

End Class

Namespace Global.TORTERIO.TORTERIOTools

    ''' <summary>
    ''' The message log of the CBox functions, shown on the command line.
    ''' </summary>
    Public NotInheritable Class TORTERIOMessaging

        Public Enum MsgTypes
            All = 0
            Err = 1
        End Enum

        ''' <summary>
        ''' Shows Message, with the exception's text and the object it is about where given, on the
        ''' command line, and in a message box when ShowMsgBox is set.
        ''' </summary>
        Public Shared Sub MessageAdd2(ByVal Message As String, Optional ByVal Ex As Exception = Nothing, Optional ByVal MsgType As MsgTypes = MsgTypes.All, Optional ByVal ShowMsgBox As Boolean = False, Optional ByVal Source As Object = Nothing)
            Dim tText As String = Message
            If Ex IsNot Nothing Then
                tText &= " (" & Ex.Message & ")"
            End If
            If Source IsNot Nothing Then
                tText &= " [" & Source.ToString & "]"
            End If
            TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(tText, True, , True)
            If ShowMsgBox Then
                MsgBox(tText, If(MsgType = MsgTypes.Err, MsgBoxStyle.Critical, MsgBoxStyle.Information))
            End If
        End Sub

    End Class

End Namespace

''' <summary>
''' Groups the Email objects that share one parentID: it holds their shared attachment table and
''' combines their send results into a single status row. Email.getAttachments fills attachments
''' once under a lock on the header, and the send paths read it. Each email calls updateStatus when
''' done, and the call that brings processed up to the list size removes the header if its own write
''' succeeded. getNextID hands out parentIDs from a shared counter that resetID restarts.
''' </summary>
Public Class EmailHeader

    Public processed As Integer
    Public emailList As List(Of Email)
    Public attachments As DataTable

    Private Shared nextID As Integer = 0

#Region "Constructors"
    Public Sub New(ByVal nEmailList As List(Of Email))
        processed = 0

        emailList = nEmailList

        attachments = Nothing
    End Sub
#End Region

#Region "Public Methods"
    'Stores last used parentID
    Public Shared Function getNextID() As Integer
        nextID += 1

        Return nextID
    End Function

    'Used to start parentID with 1 after all pending emails are queued
    Public Shared Sub resetID()
        nextID = 0
    End Sub

    'Updates tblSYS_Emails with send status and error message
    Public Function updateStatus(ByVal srv As DatabaseManager) As Boolean
        Dim success As Boolean = True

        SyncLock emailList
            processed += 1

            ' The first email's status seeds the result. Any success mixed with a failure, or a
            ' SentPartial among SentToAll, turns it into SentPartial; for example, Failed first
            ' and SentToAll later gives SentPartial.
            Dim sendStatus As Email.SendStatus = emailList(0).status

            'https://support.microsoft.com/en-us/kb/306416
            'Use StringBuilder to concat strings https://msdn.microsoft.com/en-us/library/zyzhdc6b(v=vs.71).aspx
            Dim errorMsg As New Text.StringBuilder(1000)
            errorMsg.AppendLine(emailList(0).errorMsg)

            For i As Integer = emailList.Count - 1 To 1 Step -1
                ' Using >= Failed also catches the retry-coded values that Email.Retry stores
                ' above Failed.
                If sendStatus >= Email.SendStatus.Failed Then
                    If emailList(i).status = Email.SendStatus.SentPartial OrElse emailList(i).status = Email.SendStatus.SentToAll Then
                        sendStatus = Email.SendStatus.SentPartial
                    End If
                End If

                If sendStatus = Email.SendStatus.SentToAll Then
                    If emailList(i).status >= Email.SendStatus.Failed OrElse emailList(i).status = Email.SendStatus.SentPartial Then
                        sendStatus = Email.SendStatus.SentPartial
                    End If
                End If

                If emailList(i).errorMsg <> "" Then
                    errorMsg.AppendLine(emailList(i).errorMsg)
                End If
            Next

            'Truncate error message to 1000 chars; ExecuteNonQuery escapes it. tblSYS_Emails.ErrorMessage is varchar(1000)
            Dim errorText As String = errorMsg.ToString
            errorText = errorText.Substring(0, Math.Min(errorText.Length, 1000))

            Dim database As String = emailList(0).database
            Dim parentID As Integer = emailList(0).parentID
            ' The combined result is written only to the first email's row.
            Dim id As Integer = emailList(0).id

            Try
                Select Case sendStatus
                    Case Email.SendStatus.None
                    Case Email.SendStatus.InProgress
                        srv.ExecuteNonQuery("UPDATE [{0}].dbo.tblSYS_Emails SET SendStatus = {1} WHERE ID = {2}", database, CInt(sendStatus), id)
                    Case Else
                        srv.ExecuteNonQuery("UPDATE [{0}].dbo.tblSYS_Emails SET DateSent = GetDate(),SendStatus = {1},ErrorMessage = '{2}' WHERE ID = {3}", database, CInt(sendStatus), errorText, id)
                End Select
            Catch ex As Exception
                success = False

                Log.LogError(ex)

                Threading.Thread.Sleep(299)
            End Try

            ' processed counts every call, failed writes included, so only the final call can
            ' remove the header.
            If processed = emailList.Count Then
                If success Then
                    removeEmailHeader(parentID)
                End If
            End If
        End SyncLock

        Return success
    End Function
#End Region
End Class

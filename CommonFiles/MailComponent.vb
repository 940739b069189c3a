Imports System.Net.Mail

''' <summary>
''' Sends one e-mail through System.Net.Mail; the caller's config (system.net/mailSettings) says
''' where it goes.
''' </summary>
Public Class MailComponent
    Inherits MasterPopulate

    Public Property MailFrom As String
    Public Property MailTo As String
    Public Property MailCc As String
    Public Property MailSubject As String
    Public Property MailBody As String

    Public Sub SendMail()
        Using message As New MailMessage(MailFrom, MailTo, MailSubject, MailBody)
            If MailCc <> "" Then message.CC.Add(MailCc)
            Using client As New SmtpClient()
                ' Mono's SmtpClient reads the host but not the delivery method of the config.
                Dim settings = CType(Configuration.ConfigurationManager.GetSection("system.net/mailSettings/smtp"), Net.Configuration.SmtpSection)
                If settings IsNot Nothing AndAlso settings.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory Then
                    client.DeliveryMethod = settings.DeliveryMethod
                    client.PickupDirectoryLocation = settings.SpecifiedPickupDirectory.PickupDirectoryLocation
                End If
                client.Send(message)
            End Using
        End Using
    End Sub
End Class

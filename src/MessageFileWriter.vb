Imports System.IO
Imports System.Net.Mail

Friend NotInheritable Class MessageFileWriter

    ''' <summary>
    ''' Writes oMail as an .eml file at sFile. SmtpClient's pickup directory names the file itself,
    ''' so the mail is written into a new temporary folder and copied to sFile from there.
    ''' </summary>
    Public Shared Sub Write(ByVal oMail As MailMessage, ByVal sFile As String)
        Dim sFolder As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString)

        Directory.CreateDirectory(sFolder)
        Using oSmtp As New SmtpClient
            oSmtp.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory
            oSmtp.PickupDirectoryLocation = sFolder
            oSmtp.Send(oMail)
        End Using

        File.Copy(Directory.GetFiles(sFolder)(0), sFile, True)
        Directory.Delete(sFolder, True)
    End Sub

End Class

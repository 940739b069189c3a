''' <summary>
''' Must-inherit class with no members of its own, adding nothing to CommonFiles.MailComponent.
''' </summary>
Public MustInherit Class abstractClass : Inherits CommonFiles.MailComponent

End Class

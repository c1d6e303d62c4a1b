''' <summary>
''' Example program: one form holding one alert. A click on the message prints a line; the close
''' button closes the form.
''' </summary>
Module Program

    Sub Main()
        Dim form As New Form()
        Dim alert As New MSNPopUpAlert2Ctl()
        alert.TitleText = "New message"
        alert.TitleImage = SystemIcons.Information.ToBitmap()
        alert.Text = "You have a new message. Click here to read it."
        alert.TextAsHyperlink = True
        alert.TextCursorIcon = Cursors.Hand
        AddHandler alert.CloseButtonClick, Sub(sender, e) form.Close()
        AddHandler alert.TextClicked, Sub(sender, e) Console.WriteLine("Message clicked")
        form.Controls.Add(alert)
        Application.Run(form)
    End Sub

End Module

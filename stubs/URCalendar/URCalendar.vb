' Stand-in for URCalendar, the calendar program that URUpdate updates and which is not in this repo:
' an empty window that stays open until it is closed, and nothing more.
Module URCalendar
    Sub Main()
        Application.Run(New Form With {.Text = "URCalendar"})
    End Sub
End Module

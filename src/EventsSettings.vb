' The experiment's hooks of the settings form; this experiment needs nothing done in them.
Module EventsSettings
    Sub OnSet()
    End Sub

    Sub OnLoad()
    End Sub

    Sub OnChange()
    End Sub

    Sub OnExpTypeChange()
    End Sub
End Module

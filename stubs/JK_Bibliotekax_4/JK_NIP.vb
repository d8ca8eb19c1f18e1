' Working replacement of the outside library JK_Bibliotekax_4: the countries of the European Union.
Public Module JK_NIP

    ' ISO code, Polish name, English name.
    Private ReadOnly Kraje_UE As String(,) = {
        {"AT", "Austria", "Austria"}, {"BE", "Belgia", "Belgium"}, {"BG", "Bułgaria", "Bulgaria"},
        {"HR", "Chorwacja", "Croatia"}, {"CY", "Cypr", "Cyprus"}, {"CZ", "Czechy", "Czech Republic"},
        {"DK", "Dania", "Denmark"}, {"EE", "Estonia", "Estonia"}, {"FI", "Finlandia", "Finland"},
        {"FR", "Francja", "France"}, {"GR", "Grecja", "Greece"}, {"ES", "Hiszpania", "Spain"},
        {"NL", "Holandia", "Netherlands"}, {"IE", "Irlandia", "Ireland"}, {"LT", "Litwa", "Lithuania"},
        {"LU", "Luksemburg", "Luxembourg"}, {"LV", "Łotwa", "Latvia"}, {"MT", "Malta", "Malta"},
        {"DE", "Niemcy", "Germany"}, {"PL", "Polska", "Poland"}, {"PT", "Portugalia", "Portugal"},
        {"RO", "Rumunia", "Romania"}, {"SK", "Słowacja", "Slovakia"}, {"SI", "Słowenia", "Slovenia"},
        {"SE", "Szwecja", "Sweden"}, {"HU", "Węgry", "Hungary"}, {"IT", "Włochy", "Italy"}}

    ''' <summary>The ISO code of an EU country from its Polish or English name in any case; "" otherwise.</summary>
    Public Function JK_Oddaj_Kraj_UE_ISO(nazwa As String) As String
        For i As Integer = 0 To Kraje_UE.GetLength(0) - 1
            If String.Equals(nazwa.Trim, Kraje_UE(i, 1), StringComparison.CurrentCultureIgnoreCase) OrElse
               String.Equals(nazwa.Trim, Kraje_UE(i, 2), StringComparison.CurrentCultureIgnoreCase) Then Return Kraje_UE(i, 0)
        Next
        Return ""
    End Function

    ''' <summary>The Polish name of the EU country with that ISO code; "" for a code outside the EU.</summary>
    Public Function JK_Oddaj_Kraj_UE_Nazwa(kod As String) As String
        For i As Integer = 0 To Kraje_UE.GetLength(0) - 1
            If String.Equals(kod.Trim, Kraje_UE(i, 0), StringComparison.OrdinalIgnoreCase) Then Return Kraje_UE(i, 1)
        Next
        Return ""
    End Function

End Module

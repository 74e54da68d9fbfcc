' Stand-in for the Office core type library (Microsoft.Office.Core): the Mso enumerations the module uses, with their
' Office values, and LanguageSettings, which answers with the language of the running user interface.
Namespace Microsoft.Office.Core

    Public Enum MsoTriState
        msoTrue = -1
        msoFalse = 0
        msoCTrue = 1
    End Enum

    Public Enum MsoAutomationSecurity
        msoAutomationSecurityLow = 1
        msoAutomationSecurityByUI = 2
        msoAutomationSecurityForceDisable = 3
    End Enum

    Public Enum MsoLineStyle
        msoLineSingle = 1
    End Enum

    Public Enum MsoAppLanguageID
        msoLanguageIDInstall = 1
        msoLanguageIDUI = 2
        msoLanguageIDHelp = 3
        msoLanguageIDExeMode = 4
    End Enum

    ' Windows locale identifiers.
    Public Enum MsoLanguageID
        msoLanguageIDAfrikaans = 1078
        msoLanguageIDDanish = 1030
        msoLanguageIDEnglishUS = 1033
        msoLanguageIDEnglishUK = 2057
        msoLanguageIDEnglishAUS = 3081
        msoLanguageIDEnglishCanadian = 4105
        msoLanguageIDEnglishNewZealand = 5129
        msoLanguageIDEnglishIreland = 6153
        msoLanguageIDEnglishSouthAfrica = 7177
        msoLanguageIDEnglishJamaica = 8201
        msoLanguageIDEnglishCaribbean = 9225
        msoLanguageIDEnglishBelize = 10249
        msoLanguageIDEnglishTrinidadTobago = 11273
        msoLanguageIDEnglishZimbabwe = 12297
        msoLanguageIDEnglishPhilippines = 13321
        msoLanguageIDEnglishIndonesia = 14345
        msoLanguageIDFrench = 1036
        msoLanguageIDFrenchCanadian = 3084
        msoLanguageIDFrenchLuxembourg = 5132
        msoLanguageIDFrenchMonaco = 6156
        msoLanguageIDFrenchWestIndies = 7180
        msoLanguageIDFrenchReunion = 8204
        msoLanguageIDFrenchZaire = 9228
        msoLanguageIDFrenchSenegal = 10252
        msoLanguageIDFrenchCameroon = 11276
        msoLanguageIDFrenchCotedIvoire = 12300
        msoLanguageIDFrenchMali = 13324
        msoLanguageIDFrenchMorocco = 14348
        msoLanguageIDFrenchHaiti = 15372
        msoLanguageIDGerman = 1031
        msoLanguageIDGermanAustria = 3079
        msoLanguageIDGermanLuxembourg = 4103
        msoLanguageIDGermanLiechtenstein = 5127
        msoLanguageIDGreek = 1032
        msoLanguageIDItalian = 1040
        msoLanguageIDNorwegianBokmol = 1044
        msoLanguageIDNorwegianNynorsk = 2068
        msoLanguageIDPolish = 1045
        msoLanguageIDPortuguese = 2070
        msoLanguageIDRussian = 1049
        msoLanguageIDRussianMoldova = 2073
        msoLanguageIDSpanish = 1034
        msoLanguageIDSpanishModernSort = 3082
        msoLanguageIDSpanishGuatemala = 4106
        msoLanguageIDSpanishCostaRica = 5130
        msoLanguageIDSpanishPanama = 6154
        msoLanguageIDSpanishDominicanRepublic = 7178
        msoLanguageIDSpanishVenezuela = 8202
        msoLanguageIDSpanishColombia = 9226
        msoLanguageIDSpanishPeru = 10250
        msoLanguageIDSpanishArgentina = 11274
        msoLanguageIDSpanishEcuador = 12298
        msoLanguageIDSpanishChile = 13322
        msoLanguageIDSpanishUruguay = 14346
        msoLanguageIDSpanishParaguay = 15370
        msoLanguageIDSpanishBolivia = 16394
        msoLanguageIDSpanishHonduras = 18442
        msoLanguageIDSpanishNicaragua = 19466
        msoLanguageIDSpanishPuertoRico = 20490
        msoLanguageIDSwedish = 1053
        msoLanguageIDSwedishFinland = 2077
    End Enum

    Public Class LanguageSettings
        ''' <summary>
        ''' Id is ignored, and the LCID of the .NET current UI culture comes back for every kind.
        ''' Office answers the install, user interface, help and exe-mode languages each from its
        ''' own settings, and these can differ.
        ''' </summary>
        Public Function LanguageID(Id As MsoAppLanguageID) As Integer
            Return Globalization.CultureInfo.CurrentUICulture.LCID
        End Function
    End Class

End Namespace

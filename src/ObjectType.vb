Imports System.ComponentModel

''' <summary>
''' The type lists and backing fields of ObjectType. A type row belongs to a group (typeGroup, for
''' example "UNCPath" or "StockRotation") and is found in it by its token.
''' </summary>
Partial Public Class ObjectType

    ''' <summary>
    ''' Kinds of UNC path. uncTypeTokens gives each its token.
    ''' </summary>
    Public Enum UNCTypes
        <Description("Drucker")>
        Printer
        <Description("Datei")>
        File
        <Description("Report")>
        Report
        <Description("Bild")>
        Image
        <Description("Verzeichnis")>
        Directory
    End Enum

    ''' <summary>
    ''' Kinds of goods movement as types of the StockRotation group. stockRotationTypeTokens gives
    ''' each its token. These are not the StockRotation states (StockRotation.StockRotationTypes).
    ''' </summary>
    Public Enum StockRotationTypes
        <Description("Wareneingang")>
        Incoming
        <Description("Lager -> Produktion")>
        StorageToProduction
        <Description("Produktion -> Lager")>
        ProductionToStorage
        <Description("Lager -> Lager")>
        StorageToStorage
        <Description("Archiv")>
        Archive
        <Description("Transport")>
        Transport
        <Description("Löschen")>
        Delete
    End Enum

    ''' <summary>
    ''' Article kinds. getArticleTypeToken gives each its one-letter token, the letters of
    ''' Article.TypeToken.
    ''' </summary>
    Public Enum ArticleTypes
        <Description("Artikel")>
        Artikel
        <Description("Seriennummer")>
        Seriennummer
        <Description("Kein Lager")>
        KeinLager
        <Description("Text")>
        Text
        <Description("Chargen")>
        Chargen
        <Description("Stückliste ohne Lager")>
        StücklisteOhneLager
        <Description("Arbeitszeit")>
        Arbeitszeit
        <Description("Rezept")>
        Rezept
        <Description("Zuzahlung")>
        Zuzahlung
        <Description("Eigenanteil")>
        Eigenanteil
        <Description("Eigenanteil fix")>
        EigenanteilFix
    End Enum

    Private _objectTypeID As Integer?
    Private _typeText As String
    Private _typeGroup As String
    Private _typeToken As String

End Class

' Holds one cardholder record as public fields with defaults, plus two parallel collections of
' extra name/value pairs that AddDynamicField fills.
Imports System

Public Class CardholderFields

    Public Number, Last_Name, First_Name As String
    ''' <summary>
    ''' New records start as the Cardholder type with Wiegand technology, and Validated starts True.
    ''' </summary>
    Public Type As CardholderTypes = CardholderTypes.Cardholder
    Public Badge As String
    Public Technology As CardTechnologies = CardTechnologies.Wiegand
    Public Photo, Department, Office_Phone, Access_Group, PIN_code, From_Date, To_Date As String
    Public Validated As Boolean = True
    Public Street, City, ZIP, Personal_Phone, Description, Car_Number, ID As String
    Public Supervisor As Boolean = False
    Public Label_1, Label_2, Label_3, Label_4, Company, Lift_Program, Parking_Users_Group As String
    Public MultiSite_Type As MultiSite_Types
    Public Site, Personal_WP, Personal_CL As String
    Public Keep_card_on_motorized_reader As Boolean
    Public No_APB As Boolean
    Public No_access_during_holidays As Boolean
    Public Reset_APB As Boolean
    Public Need_Escort As Boolean
    Public Badge_Printing_Layout, Visited_person, Visited_person_location, Visit_purpose As String

    Public Enum CardholderTypes
        Visitor = 0
        Cardholder = 1
        Guard = 2
        DELETED = 3
    End Enum

    Public Enum CardTechnologies
        ''' <summary>
        ''' Numbering starts at 1, so a Technology value of zero matches no member.
        ''' </summary>
        Magnetic = 1
        BarCode = 2
        Wiegand = 3
        Wiegand2 = 4
        WiegandKeypad = 5
        BioSmartCard = 6
        Touch = 7
        Radio = 8
    End Enum

    Public Enum MultiSite_Types
        isLocal = 0
        isShared = 1
        isGlobal = 2
    End Enum

    ''' <summary>
    ''' Names and values stay paired by position, so the Nth name goes with the Nth value; nothing
    ''' rejects duplicate names.
    ''' </summary>
    Public Col_DF_Names As New Collection
    Public Col_DF_Values As New Collection

    Public Sub AddDynamicField(ByVal Name As String, ByVal Value As String)
        ' Spaces become underscores, so "Car Color" is stored as "Car_Color"; the value is stored
        ' unchanged.
        Col_DF_Names.Add(Replace(Name, " ", "_"))
        Col_DF_Values.Add(Value)
    End Sub

End Class

' Holds the device names the engine knows, each a string constant of the form manufacturer,
' underscore, model, sometimes followed by a dot and a number, and answers questions about them.
' GetByManufacturer finds names by reflecting over this module's constants, so a new constant is
' picked up without any list to update. CanInitialize and the Is...DeviceName checks use fixed
' lists that must be extended by hand. ManufacturerToString and StringToManufacturer map between
' the Manufacturer enum and the lowercase prefix used for matching.
Option Compare Text

Imports ralroRex

Namespace PaymentEngine
Module modDeviceNames
    ''' <summary>
    ''' An underscore, the same character GetByManufacturer appends to a manufacturer prefix; being
    ''' a literal field, it is also visited there, but its value never starts with a prefix, so it
    ''' is never returned.
    ''' </summary>
    Friend Const SEPARATOR As Char = "_"c
    Friend Const Device_Verifone_1000 As String = "Verifone_1000"
    Friend Const Device_Verifone_Mx830 As String = "Verifone_Mx830"
    Friend Const Device_Verifone_Mx850 As String = "Verifone_Mx850"
    Friend Const Device_Verifone_Mx860 As String = "Verifone_Mx860"
    Friend Const Device_Verifone_Mx870 As String = "Verifone_Mx870"
    Friend Const Device_Verifone_Mx880 As String = "Verifone_Mx880"
    Friend Const Device_Verifone_Mx915 As String = "Verifone_Mx915"
    Friend Const Device_Verifone_Mx925 As String = "Verifone_Mx925"
    Friend Const Device_Verifone_Vx805 As String = "Verifone_Vx805"

    ''' <summary>
    ''' A name with a dot and number is a separate entry from the bare model name: "Verifone_Mx915"
    ''' and "Verifone_Mx915.4" are different strings, and CanInitialize lists both.
    ''' </summary>
    Friend Const Device_Verifone_Mx850_4 As String = "Verifone_Mx850.4"
    Friend Const Device_Verifone_Mx860_4 As String = "Verifone_Mx860.4"
    Friend Const Device_Verifone_Mx870_4 As String = "Verifone_Mx870.4"
    Friend Const Device_Verifone_Mx880_4 As String = "Verifone_Mx880.4"
    Friend Const Device_Verifone_Mx915_4 As String = "Verifone_Mx915.4"
    Friend Const Device_Verifone_Mx925_4 As String = "Verifone_Mx925.4"
    Friend Const Device_Verifone_P200_4 As String = "Verifone_P200.4"
    Friend Const Device_Verifone_P400_4 As String = "Verifone_P400.4"
    Friend Const Device_Verifone_M400_4 As String = "Verifone_M400.4"
    Friend Const Device_Verifone_E285_4 As String = "Verifone_E285.4"

    Friend Const Device_Verifone_Mx830_7 As String = "Verifone_Mx830.7"
    Friend Const Device_Verifone_Mx850_7 As String = "Verifone_Mx850.7"
    Friend Const Device_Verifone_Mx860_7 As String = "Verifone_Mx860.7"
    Friend Const Device_Verifone_Mx870_7 As String = "Verifone_Mx870.7"
    Friend Const Device_Verifone_Mx880_7 As String = "Verifone_Mx880.7"
    Friend Const Device_Verifone_Mx915_7 As String = "Verifone_Mx915.7"
    Friend Const Device_Verifone_Mx925_7 As String = "Verifone_Mx925.7"
    Friend Const Device_Verifone_Vx805_4 As String = "Verifone_Vx805.4"
    Friend Const Device_Verifone_Vx805_5 As String = "Verifone_Vx805.5"
    Friend Const Device_Verifone_Vx820_1 As String = "Verifone_Vx820.1"
    Friend Const Device_Verifone_Vx690_11 As String = "Verifone_Vx690.11"

    Friend Const Device_Pax_SP30_3 As String = "Pax_SP30.3"
    Friend Const Device_Pax_S300_3 As String = "Pax_S300.3"
    Friend Const Device_Pax_S920_3 As String = "Pax_S920.3"
    Friend Const Device_Pax_PX7_3 As String = "Pax_PX7.3"
    Friend Const Device_Pax_PX5_3 As String = "Pax_PX5.3"
    Friend Const Device_Pax_D210_3 As String = "Pax_D210.3"
    Friend Const Device_Pax_D220_3 As String = "Pax_D220.3"
    Friend Const Device_Pax_A35_3 As String = "Pax_A35.3"

    Friend Const Device_Pax_A3700_3 As String = "Pax_A3700.3"
    Friend Const Device_Pax_A60_3 As String = "Pax_A60.3"
    Friend Const Device_Pax_A77_3 As String = "Pax_A77.3"
    Friend Const Device_Pax_A80_3 As String = "Pax_A80.3"
    Friend Const Device_Pax_A920_3 As String = "Pax_A920.3"
    Friend Const Device_Pax_A920Max_3 As String = "Pax_A920Max.3"
    Friend Const Device_Pax_A920Pro_3 As String = "Pax_A920Pro.3"
    Friend Const Device_Pax_Aries6_3 As String = "Pax_Aries6.3"
    Friend Const Device_Pax_Aries8_3 As String = "Pax_Aries8.3"

    ''' <summary>
    ''' These identifiers are styled differently, but their values keep the Pax_ prefix, so
    ''' GetByManufacturer(PAX) returns them along with the Pax_..._3 names.
    ''' </summary>
    Friend Const DevicePaxA35V13 As String = "Pax_A35.13"
    Friend Const DevicePaxA3700V13 As String = "Pax_A3700.13"
    Friend Const DevicePaxA60V13 As String = "Pax_A60.13"
    Friend Const DevicePaxA77V13 As String = "Pax_A77.13"
    Friend Const DevicePaxA80V13 As String = "Pax_A80.13"
    Friend Const DevicePaxA920V13 As String = "Pax_A920.13"
    Friend Const DevicePaxA920ProV13 As String = "Pax_A920Pro.13"
    Friend Const DevicePaxA920MaxV13 As String = "Pax_A920Max.13"
    Friend Const DevicePaxA30V13 As String = "Pax_A30.13"


    Friend Const Device_Ingenico_iPP320 As String = "Ingenico_iPP320"
    Friend Const Device_Ingenico_iPP350 As String = "Ingenico_iPP350"
    Friend Const Device_Ingenico_iSC250 As String = "Ingenico_iSC250"
    Friend Const Device_Ingenico_iSC350 As String = "Ingenico_iSC350"
    Friend Const Device_Ingenico_iSC480 As String = "Ingenico_iSC480"

    Friend Const Device_Ingenico_iCT250_2 As String = "Ingenico_iCT250.2"
    Friend Const Device_Ingenico_Desk5000_2 As String = "Ingenico_Desk5000.2"
    Friend Const Device_Ingenico_Move5000_2 As String = "Ingenico_Move5000.2"

    Friend Const Device_Ingenico_iCT250_10 As String = "Ingenico_iCT250.10"
    Friend Const Device_Ingenico_iPP320_6 As String = "Ingenico_iPP320.6"
    Friend Const Device_Ingenico_iPP350_6 As String = "Ingenico_iPP350.6"
    Friend Const Device_Ingenico_iSC250_6 As String = "Ingenico_iSC250.6"
    Friend Const Device_Ingenico_iSC350_6 As String = "Ingenico_iSC350.6"
    Friend Const Device_Ingenico_iSC480_6 As String = "Ingenico_iSC480.6"
    Friend Const Device_Ingenico_Lane3000_14 As String = "Ingenico_Lane3000.14"

    Friend Const Device_Topaz_T_LBK57GC_BHSB_R As String = "Topaz_T-LBK57GC-BHSB-R"
    ''' <summary>
    ''' These differ from the Pax_ names only in case, and GetByManufacturer lowercases values, so
    ''' they are returned for PAX as well.
    ''' </summary>
    Friend Const Device_PAX_SP30 As String = "PAX_SP30"
    Friend Const Device_PAX_S300 As String = "PAX_S300"
    Friend Const Device_PAX_MT30 As String = "PAX_MT30"
    ''' <summary>
    ''' ePad has no manufacturer prefix, so no Manufacturer value returns it from GetByManufacturer.
    ''' </summary>
    Friend Const Device_Pad As String = "ePad"
    Friend Const Device_IDTech_Augusta As String = "IDTech_Augusta"

    Friend Const Device_IDTech_VP3300_12 As String = "IDTech_VP3300.12"
    Friend Const Device_IDTech_VP6300_12 As String = "IDTech_VP6300.12"
    Friend Const Device_IDTech_VP6800_12 As String = "IDTech_VP6800.12"
    Friend Const Device_IDTech_VP3350_12 As String = "IDTech_VP3350.12"
    Friend Const Device_IDTech_VP6825_12 As String = "IDTech_VP6825.12"

    ''' <summary>
    ''' True only for the names listed below, matched by lowercasing both sides: "verifone_mx915.4"
    ''' gives True and "Verifone_Mx850.4" gives False. The lowercasing is needed because Contains
    ''' uses ordinary string equality, which Option Compare Text does not change; a Nothing
    ''' deviceName throws from ToLower.
    ''' </summary>
    Friend Function CanInitialize(deviceName As String) As Boolean
        Dim a = {
            Device_Verifone_Mx915_4, Device_Verifone_Mx925_4, Device_Verifone_Mx915, Device_Verifone_Vx805, Device_Verifone_Mx925,
            Device_Verifone_P200_4, Device_Verifone_P400_4, Device_Verifone_M400_4, Device_Verifone_E285_4, Device_Verifone_Mx880_7, Device_Verifone_Mx915_7, Device_Verifone_Mx925_7,
            Device_Verifone_Vx805_4, Device_Verifone_Vx805_5,
            Device_IDTech_VP3300_12, Device_IDTech_VP6300_12, Device_IDTech_VP6800_12, Device_IDTech_VP3350_12, Device_IDTech_VP6825_12
            }
        Return a.Select(Function(s) s.ToLower).Contains(deviceName.ToLower)
    End Function

    ''' <summary>
    ''' NONE is first and so is the enum's default value; ManufacturerToString gives it an empty
    ''' string, and StringToManufacturer returns it for any unknown text.
    ''' </summary>
    Public Enum Manufacturer
        NONE
        VERIFONE
        PAX
        INGENICO
        IDTECH
        TOPAZ
    End Enum

    ''' <summary>
    ''' Takes every static literal field of this module, public or not, turns each value into a
    ''' string and keeps those whose lowercased value starts with the manufacturer's prefix plus an
    ''' underscore. For VERIFONE that is "verifone_", so "Verifone_Mx915.4" is kept; for NONE it is
    ''' "_", which no constant starts with, so the result is empty. Any constant added here with
    ''' such a prefix is returned, device name or not, and the query runs again each time it is
    ''' enumerated.
    ''' </summary>
    Friend Function GetByManufacturer(Mnfctr As Manufacturer) As IEnumerable(Of String)
        Return GetType(modDeviceNames).GetFields(System.Reflection.BindingFlags.NonPublic + System.Reflection.BindingFlags.Static + System.Reflection.BindingFlags.Public).
            Where(Function(x) x.IsLiteral).
            Select(Function(x) x.GetRawConstantValue().ToString()).
            Where(Function(x) x.ToLower.StartsWith(ManufacturerToString(Mnfctr) & "_"))
    End Function

    ''' <summary>
    ''' Gives the lowercase prefix GetByManufacturer compares against lowercased names; NONE, or any
    ''' value outside the enum, gives an empty string.
    ''' </summary>
    Friend Function ManufacturerToString(Mnfctr As Manufacturer) As String
        Select Case Mnfctr
            Case Manufacturer.IDTECH
                Return "idtech"
            Case Manufacturer.INGENICO
                Return "ingenico"
            Case Manufacturer.PAX
                Return "pax"
            Case Manufacturer.TOPAZ
                Return "topaz"
            Case Manufacturer.VERIFONE
                Return "verifone"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' The inverse of ManufacturerToString for the five named manufacturers, ignoring case:
    ''' "Verifone" and "VERIFONE" both give VERIFONE, while "" or any other text gives NONE; a
    ''' Nothing argument throws from ToLower.
    ''' </summary>
    Friend Function StringToManufacturer(Mnftr As String) As Manufacturer
        Mnftr = Mnftr.ToLower
        Select Case Mnftr
            Case "idtech"
                Return Manufacturer.IDTECH
            Case "ingenico"
                Return Manufacturer.INGENICO
            Case "pax"
                Return Manufacturer.PAX
            Case "topaz"
                Return Manufacturer.TOPAZ
            Case "verifone"
                Return Manufacturer.VERIFONE
            Case Else
                Return Manufacturer.NONE
        End Select
    End Function

    ''' <summary>
    ''' The four Verifone .4 names listed; modDevice's IsEngageCanada also requires the merchant
    ''' currency to be Cad.
    ''' </summary>
    Public Function IsEngageDeviceName(deviceName As String) As Boolean
        Return deviceName.In(Device_Verifone_P200_4, Device_Verifone_P400_4, Device_Verifone_M400_4, Device_Verifone_E285_4)
    End Function

    ''' <summary>
    ''' The five Verifone Vx names, with and without a suffix.
    ''' </summary>
    Public Function IsVxDeviceName(deviceName As String) As Boolean
        Return deviceName.In(Device_Verifone_Vx690_11, Device_Verifone_Vx805, Device_Verifone_Vx805_4, Device_Verifone_Vx805_5, Device_Verifone_Vx820_1)
    End Function
    ''' <summary>
    ''' Two of the five IDTech .12 names.
    ''' </summary>
    Public Function IsNeo3DeviceName(deviceName As String) As Boolean
        Return deviceName.In(Device_IDTech_VP3350_12, Device_IDTech_VP6825_12)
    End Function
End Module
End Namespace

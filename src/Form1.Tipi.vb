' Declares the nested types Form1 uses: a device-kind enumeration and value structures for device
' identity, boards, parameter adjustments and saved form and serial settings. Only two structures
' hold logic: firmware-text classification and configuration defaults.
Imports Ionic.Zip

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents CicloAutomaticoButton As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents CollaudoHopper As System.Windows.Forms.Button
    Friend WithEvents CheckBoxLoopImei As System.Windows.Forms.CheckBox

#Region "TYPES"
    ''' <summary>
    ''' NON_LO_SO is the first member, so it equals 0 and is what an unassigned variable of this
    ''' enum holds.
    ''' </summary>
    Public Enum TIPI_DI_DISPOSITIVI_GESTITI
        NON_LO_SO
        TRASCINATORE
        ACS_ARM
        LYNX_3
        LIBRA_FREESCALE
        CMT_ARM1
        HOPPER_PULSE
    End Enum

    Structure tInfoDeviceCcTalk
        Public indirizzoHex As String
        Public fw As String
        Public productCode As String
        Public ritardo_frenata As Integer

        ''' <summary>
        ''' Each ? matches exactly one character, so "u1.2 A3.4.5" matches but "u10.2 A3.4.5" does
        ''' not; an empty fw returns False.
        ''' </summary>
        Function isArm() As Boolean
            If fw Like "u?.? A?.?.?" Then
                Return True
            End If

            Return False
        End Function
    End Structure

    Structure Slave
        Public Address As String
        Public CodiceScheda As String
        Public FileUpgrade As String
        Public Tipo As String
    End Structure

    Structure InterventoParametri
        Public address As String
        Public Allargare As Boolean
        Public DeltaRaggiungere As Integer
    End Structure

    Structure tFileConfig
        Public com_number As Integer
        Public flagSuperUser As Boolean
        Public formTop, formLeft As Integer
        Public flagEnableLog As Boolean
        Public flagSerialeConEcho As Boolean

        ''' <summary>
        ''' A new tFileConfig starts with every field zero or False (com_number 0, logging off), so
        ''' call this first to get port 1, position 100,100, logging and echo on.
        ''' </summary>
        Sub SetDefault()
            com_number = 1
            flagSuperUser = False
            formTop = 100
            formLeft = 100
            flagEnableLog = True
            flagSerialeConEcho = True
        End Sub
    End Structure

#End Region


End Class

' Converts the WSTM temperature limit fields, and the one-point calibration fields when that
' option is active, between Celsius and Fahrenheit whenever the unit drop-down changes. Each
' field's current text is read as a number in the old unit and rewritten in the new one. The two
' limit section labels are then updated to name the new unit. The conversion takes the boxes to
' hold values in the opposite unit, so it depends on this handler running once per actual change
' of selection.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI

Partial Public Class NodeDetails
    Inherits System.Web.UI.Page

    Protected Sub WSTMUnit_DropDownList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles WSTMUnit_DropDownList.SelectedIndexChanged
        Dim InletMinGood As Double
        Dim InletMaxOOS As Double
        Dim OutletMaxLeaking As Double
        Dim OutletMaxGood As Double
        Dim OutletMaxOOS As Double
        InletMinGood = 0
        InletMaxOOS = 0
        OutletMaxLeaking = 0
        OutletMaxGood = 0
        OutletMaxOOS = 0

        ' Val reads the leading numeric part of the text with a dot as the decimal separator and
        ' yields 0 for non-numeric text. An empty box stays 0 and is still converted, so a blank
        ' field becomes 32 after a switch to °F.
        If WSTMInletMinGoodTemp_TextBox.Text <> "" Then InletMinGood = Val(WSTMInletMinGoodTemp_TextBox.Text)
        If WSTMInletMaxOOSTemp_TextBox.Text <> "" Then InletMaxOOS = Val(WSTMInletMaxOOSTemp_TextBox.Text)
        If WSTMOutletMaxLeakingTemp_TextBox.Text <> "" Then OutletMaxLeaking = Val(WSTMOutletMaxLeakingTemp_TextBox.Text)
        If WSTMOutletMaxGoodTemp_TextBox.Text <> "" Then OutletMaxGood = Val(WSTMOutletMaxGoodTemp_TextBox.Text)
        If WSTMOutletMaxOOSTemp_TextBox.Text <> "" Then OutletMaxOOS = Val(WSTMOutletMaxOOSTemp_TextBox.Text)

        ' Choosing F means the boxes held Celsius: F = C × 1.8 + 32, so 100 becomes 212 and −40
        ' stays −40. Both the bare letter and the degree-sign form are accepted as list values.
        If WSTMUnit_DropDownList.SelectedValue = "F" Or WSTMUnit_DropDownList.SelectedValue = "°F" Then
            ' InvariantCulture writes a dot as the decimal separator, the same separator Val
            ' expects when these values are read back on the next switch.
            WSTMInletMinGoodTemp_TextBox.Text = ((InletMinGood * 1.8) + 32).ToString(System.Globalization.CultureInfo.InvariantCulture)
            WSTMInletMaxOOSTemp_TextBox.Text = ((InletMaxOOS * 1.8) + 32).ToString(System.Globalization.CultureInfo.InvariantCulture)
            WSTMOutletMaxLeakingTemp_TextBox.Text = ((OutletMaxLeaking * 1.8) + 32).ToString(System.Globalization.CultureInfo.InvariantCulture)
            WSTMOutletMaxGoodTemp_TextBox.Text = ((OutletMaxGood * 1.8) + 32).ToString(System.Globalization.CultureInfo.InvariantCulture)
            WSTMOutletMaxOOSTemp_TextBox.Text = ((OutletMaxOOS * 1.8) + 32).ToString(System.Globalization.CultureInfo.InvariantCulture)
            Label56.Text = "Inlet Temperature Limits (°F)"
            Label57.Text = "Outlet Temperature Limits (°F)"
        ElseIf WSTMUnit_DropDownList.SelectedValue = "C" Or WSTMUnit_DropDownList.SelectedValue = "°C" Then
            ' Inverse formula C = (F − 32) / 1.8, so 212 gives 100, while 70 gives 21.111… and is
            ' written with many decimals. A selected value other than these four leaves every
            ' field and label unchanged.
            WSTMInletMinGoodTemp_TextBox.Text = ((InletMinGood - 32) / 1.8).ToString(System.Globalization.CultureInfo.InvariantCulture)
            WSTMInletMaxOOSTemp_TextBox.Text = ((InletMaxOOS - 32) / 1.8).ToString(System.Globalization.CultureInfo.InvariantCulture)
            WSTMOutletMaxLeakingTemp_TextBox.Text = ((OutletMaxLeaking - 32) / 1.8).ToString(System.Globalization.CultureInfo.InvariantCulture)
            WSTMOutletMaxGoodTemp_TextBox.Text = ((OutletMaxGood - 32) / 1.8).ToString(System.Globalization.CultureInfo.InvariantCulture)
            WSTMOutletMaxOOSTemp_TextBox.Text = ((OutletMaxOOS - 32) / 1.8).ToString(System.Globalization.CultureInfo.InvariantCulture)
            Label56.Text = "Inlet Temperature Limits (°C)"
            Label57.Text = "Outlet Temperature Limits (°C)"
        End If

        ' Calibration values convert only when the checkbox is both enabled and checked; otherwise
        ' they keep their old unit while the limits change.
        If OnePointCal_CheckBox.Enabled = True And OnePointCal_CheckBox.Checked = True Then
            Dim InletCurrVal As Double
            Dim InletDesiredVal As Double
            Dim OutletCurrVal As Double
            Dim OutletDesiredVal As Double

            InletCurrVal = 0
            InletDesiredVal = 0
            OutletCurrVal = 0
            OutletDesiredVal = 0

            If InletCurrentVal_TextBox.Text <> "" Then InletCurrVal = Val(InletCurrentVal_TextBox.Text)
            If OutletCurrentVal_TextBox.Text <> "" Then OutletCurrVal = Val(OutletCurrentVal_TextBox.Text)
            If InletDesiredVal_TextBox.Text <> "" Then InletDesiredVal = Val(InletDesiredVal_TextBox.Text)
            If OutletDesiredVal_TextBox.Text <> "" Then OutletDesiredVal = Val(OutletDesiredVal_TextBox.Text)

            ' Uses the same formulas as the limit fields, but CStr formats with the current
            ' culture rather than InvariantCulture.
            If WSTMUnit_DropDownList.SelectedValue = "F" Or WSTMUnit_DropDownList.SelectedValue = "°F" Then
                InletCurrentVal_TextBox.Text = CStr((InletCurrVal * 1.8) + 32)
                OutletCurrentVal_TextBox.Text = CStr((OutletCurrVal * 1.8) + 32)
                InletDesiredVal_TextBox.Text = CStr((InletDesiredVal * 1.8) + 32)
                OutletDesiredVal_TextBox.Text = CStr((OutletDesiredVal * 1.8) + 32)

            ElseIf WSTMUnit_DropDownList.SelectedValue = "C" Or WSTMUnit_DropDownList.SelectedValue = "°C" Then
                InletCurrentVal_TextBox.Text = CStr((InletCurrVal - 32) / 1.8)
                OutletCurrentVal_TextBox.Text = CStr((OutletCurrVal - 32) / 1.8)
                InletDesiredVal_TextBox.Text = CStr((InletDesiredVal - 32) / 1.8)
                OutletDesiredVal_TextBox.Text = CStr((OutletDesiredVal - 32) / 1.8)

            End If
        End If
    End Sub

End Class

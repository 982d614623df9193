' Drawing helpers of the HSky and ibqsImage stand-ins, compiled into both.
Imports System
Imports System.Drawing
Imports System.Drawing.Text

Friend Module Paint

    Function Col(rrggbb As String) As Color
        Return Color.FromArgb(&HFF000000 Or Convert.ToInt32(rrggbb, 16))
    End Function

    ' The named font when installed, else one that has Chinese glyphs, else the default sans serif.
    Function Family(name As String) As FontFamily
        Dim fallback As FontFamily = FontFamily.GenericSansSerif
        For Each f As FontFamily In New InstalledFontCollection().Families
            If f.Name = name Then Return f
            If f.Name = "Droid Sans Fallback" OrElse f.Name.Contains("WenQuanYi") OrElse f.Name.Contains("CJK SC") Then fallback = f
        Next
        Return fallback
    End Function

End Module

''' <summary>
''' The point, link and shape codes the subassemblies give their geometry.
''' </summary>
Public Class CodesSpecific

    ''' <summary>
    ''' Wraps one code string. It is set once by the constructor and read through `Code`.
    ''' </summary>
    Public Class CodeInfo
        Public ReadOnly Code As String

        Public Sub New(ByVal code As String)
            Me.Code = code
        End Sub
    End Class

    ''' <summary>
    ''' Shared instances, created once and reused by every subassembly that gives a code.
    ''' </summary>
    Public Class Codes
        ''' <summary>
        ''' Each field's string equals the field's own name, for example `Flowline_Gutter` holds
        ''' "Flowline_Gutter".
        ''' </summary>
        Public Shared ReadOnly BackCurb As New CodeInfo("BackCurb")
        Public Shared ReadOnly Base As New CodeInfo("Base")
        Public Shared ReadOnly Crown As New CodeInfo("Crown")
        Public Shared ReadOnly CrownBase As New CodeInfo("CrownBase")
        Public Shared ReadOnly CrownPave1 As New CodeInfo("CrownPave1")
        Public Shared ReadOnly CrownPave2 As New CodeInfo("CrownPave2")
        Public Shared ReadOnly CrownSub As New CodeInfo("CrownSub")
        Public Shared ReadOnly Curb As New CodeInfo("Curb")
        Public Shared ReadOnly Datum As New CodeInfo("Datum")
        Public Shared ReadOnly ETW As New CodeInfo("ETW")
        Public Shared ReadOnly ETWPave1 As New CodeInfo("ETWPave1")
        Public Shared ReadOnly ETWPave2 As New CodeInfo("ETWPave2")
        Public Shared ReadOnly ETWPave3 As New CodeInfo("ETWPave3")
        Public Shared ReadOnly ETWSub As New CodeInfo("ETWSub")
        Public Shared ReadOnly Flange As New CodeInfo("Flange")
        Public Shared ReadOnly Flowline_Gutter As New CodeInfo("Flowline_Gutter")
        Public Shared ReadOnly Lane As New CodeInfo("Lane")
        Public Shared ReadOnly LanePave1 As New CodeInfo("LanePave1")
        Public Shared ReadOnly LanePave2 As New CodeInfo("LanePave2")
        Public Shared ReadOnly LanePave3 As New CodeInfo("LanePave3")
        Public Shared ReadOnly LaneSub As New CodeInfo("LaneSub")
        ''' <summary>
        ''' `Pave`, `Pave1` and `Pave2` are separate codes from the `LanePave` and `CrownPave` ones.
        ''' </summary>
        Public Shared ReadOnly Pave As New CodeInfo("Pave")
        Public Shared ReadOnly Pave1 As New CodeInfo("Pave1")
        Public Shared ReadOnly Pave2 As New CodeInfo("Pave2")
        Public Shared ReadOnly Sod As New CodeInfo("Sod")
        Public Shared ReadOnly SubBase As New CodeInfo("SubBase")
        Public Shared ReadOnly Top As New CodeInfo("Top")
        Public Shared ReadOnly TopCurb As New CodeInfo("TopCurb")
    End Class

End Class

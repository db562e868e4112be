' Checks that FromId maps each supported clinical-system identifier to its implementing class and
' that IsSupportedId agrees. It also checks that an unsupported identifier is reported as
' unsupported and that FromId throws NotSupportedException for it.
Imports calvovio.library.ClinicalAPI

Public Class ClinicalAPITests

    <Theory>
    <InlineData(identifiers.EMIS_WEB, GetType(EMIS_Web_API))>
    <InlineData(identifiers.EMIS_PCS, GetType(EmisPcsApi))>
    <InlineData(identifiers.TPP_SystmOne, GetType(TPP_SystmOne_GPSOC_Desktop_API))>
    <InlineData(identifiers.Mock, GetType(Mock_API))>
    <InlineData(identifiers.Vision, GetType(INPS_Vision_API))>
    Public Sub FromId_gives_the_class_of_each_supported_system(id As identifiers, expected As Type)
        Assert.True(calvovio.library.ClinicalAPI.IsSupportedId(id))
        Assert.IsType(expected, FromId(id))
    End Sub

    <Fact>
    Public Sub FromId_refuses_an_unsupported_system()
        Assert.False(calvovio.library.ClinicalAPI.IsSupportedId(identifiers.EMIS_LV))
        Assert.Throws(Of NotSupportedException)(Function() FromId(identifiers.EMIS_LV))
    End Sub

End Class

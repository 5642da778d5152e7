''' <summary>HL7OptionInUse through INI and the SQL Server stand-in.</summary>
Module HL7OptionInUseTests

    ''' <summary>
    ''' Every option shares ListType TESTLIST and ApplicationType TESTAPP, and its description is
    ''' "Option " plus the code. The tests therefore clear rows by ListType and look them up by
    ''' description.
    ''' </summary>
    Private Function NewOption(ByVal Code As String, ByVal InUse As Byte) As HL7OptionInUse
        Return New HL7OptionInUse With {.Code = Code, .Description = "Option " & Code, .ListType = "TESTLIST", .ApplicationType = "TESTAPP", .InUse = InUse}
    End Function

    Public Sub SavedOptionIsFoundAndUpdateChangesInUse()
        INI.GetINI()
        Exec("DELETE FROM HL7OptionInUse WHERE ListType = @ListType", P("@ListType", "TESTLIST"))
        ' Adds A with InUse 1, then saves A again with InUse 0 as an update. A reread through the
        ' code-and-description overload shows 0. The same lookup with code B and A's description
        ' returns False.
        Check(NewOption("A", 1).Save("", HL7OptionInUse.ESaveAction.ESaveActionAdd), "Save to add")
        Dim Found As New HL7OptionInUse
        Check(Found.GetHL7OptionInUse("Option A", "TESTLIST", "TESTAPP", ""), "the option by description")
        Equal("A", Found.Code, "code")
        Equal(CByte(1), Found.InUse, "in use")
        Check(NewOption("A", 0).Save("", HL7OptionInUse.ESaveAction.ESaveActionUpdate), "Save to update")
        Check(Found.GetHL7OptionInUse("A", "Option A", "TESTLIST", "TESTAPP", ""), "the option by code and description")
        Equal(CByte(0), Found.InUse, "in use after the update")
        Check(Not Found.GetHL7OptionInUse("B", "Option A", "TESTLIST", "TESTAPP", ""), "no option with another code")
    End Sub

    Public Sub ListHoldsTheRowsOfItsTypesAndIsNothingWhenNoneMatch()
        INI.GetINI()
        Exec("DELETE FROM HL7OptionInUse WHERE ListType = @ListType", P("@ListType", "TESTLIST"))
        NewOption("A", 1).Save("", HL7OptionInUse.ESaveAction.ESaveActionAdd)
        NewOption("B", 0).Save("", HL7OptionInUse.ESaveAction.ESaveActionAdd)
        ' The list holds only the rows of TESTLIST and TESTAPP. Its order is not relied on, so the
        ' codes are sorted before comparing.
        Dim List As HL7OptionInUse.HL7OptionInUseCollection = HL7OptionInUse.GetHL7OptionInUseList("TESTLIST", "TESTAPP", "")
        Equal("A B", String.Join(" ", List.Cast(Of HL7OptionInUse)().Select(Function(o) o.Code).OrderBy(Function(c) c)), "codes listed")
        ' When no row matches, the result is Nothing rather than an empty collection.
        Check(HL7OptionInUse.GetHL7OptionInUseList("TESTLIST", "OTHERAPP", "") Is Nothing, "Nothing for an application type with no rows")
    End Sub

End Module

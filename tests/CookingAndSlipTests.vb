Imports cyreTia
Imports Xunit

''' <summary>
''' Tests cooking instructions, import translations of measurement units and a failing template
''' insert, each on the fresh database that DbTest provides. SaveNewCookIns inserts a header, reads
''' its new ciid back with GetCiId, and then inserts one step per string. The later checks go
''' through the static CookIns.cooklist and through per-object read calls.
''' </summary>
Public Class CookingAndSlipTests
    Inherits DbTest

    ''' <summary>Saves new instructions the way MtnCookIns.UpdateMethods does.</summary>
    Private Shared Function SaveNewCookIns(mealid As Integer, mealname As String, ParamArray steps() As String) As CookIns
        Dim ci As New CookIns
        ci.ciheaderrec = New CiHeader With {.cimenumealid = mealid, .cimealname = mealname, .cimealdate = New Date(2024, 3, 5), .cinoserved = 2}
        Assert.True(ci.InsertCiHeader())
        ' The header's ciid has to be known before any step is inserted.
        Assert.True(ci.GetCiId())
        For Each s In steps
            ci.mealmethod = New MealRecipeMethod With {.description = s, .servetime = New Date(2024, 3, 5, 17, 0, 0)}
            Assert.True(ci.InsertCookingInstructions(2))
        Next
        Return ci
    End Function

    <Fact>
    Public Sub DeletingOneMealsCookingInstructionsLeavesTheOthers()
        Dim lunch = SaveNewCookIns(7, "Lunch", "Slice bread")
        Dim dinner = SaveNewCookIns(8, "Dinner", "Brown the beef", "Serve")
        Assert.NotEqual(lunch.ciheaderrec.ciid, dinner.ciheaderrec.ciid)

        ' As GlobalCode.DeleteSelectedCi does for the right-clicked entry: steps, then header.
        Dim del As New CookIns
        ' A new CookIns already holds a header record, and only its ciid needs setting, because
        ' the deletes are made by id.
        del.ciheaderrec.ciid = lunch.ciheaderrec.ciid
        ' The steps are deleted before the header.
        Assert.True(del.DeleteCookingInstructions() AndAlso del.DeleteCiHeader())

        Assert.True(CookIns.CreateCookList())
        Assert.Equal({"Dinner"}, CookIns.cooklist.Select(Function(h) h.cimealname))
        Assert.True(dinner.ReadSelectedCookingInstructions())
        Assert.Equal({"Brown the beef", "Serve"}, dinner.mealmethods.Select(Function(m) m.description))
        ' Reading the steps of a deleted id returns True with no rows.
        Assert.True(del.ReadSelectedCookingInstructions())
        Assert.Empty(del.mealmethods)
    End Sub

    <Fact>
    Public Sub PluralUnitTranslationShowsThePluralName()
        Dim cup = AddUnit("cup", "cups")
        Dim tr As New ImportTrans
        ' The same unit is stored twice, once with the singular flag (0) and once with the plural
        ' flag (1).
        For Each plural In {0, 1}
            Dim it As New ImportTrans.ImportTranslations With {.source = "WW", .mwfield = "Measurement Unit",
                .importname = "c" & plural, .measurementunitid = cup.measurementunitid, .measurementunitpluralind = plural}
            Assert.Equal(1, tr.InsertImportTranslation(it))
        Next
        Dim list As List(Of ImportTrans.ImportTranslations) = Nothing
        Assert.True(tr.GetImportTranslations("WW", list), DbCommon.dberrormsg)
        ' The plural flag decides which name is shown: 0 gives cup and 1 gives cups.
        Assert.Equal({"cup", "cups"}, list.Select(Function(t) t.measurementunitname))
    End Sub

    <Fact>
    Public Sub FailedTemplateInsertReturnsMinusOneAsInsertTemplateTests()
        ' A template with no name can't be inserted: the command throws inside InsertTemplateDb.
        Dim t As New mwTemplates With {.numberofdays = 2}
        ' The failure is caught inside the method, which returns -1 and leaves a message that
        ' starts with its error title.
        Assert.Equal(-1, t.InsertTemplateDb())
        Assert.StartsWith("Add New Template Error", t.templatemsg)
    End Sub

End Class

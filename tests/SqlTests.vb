Imports System.Data.SqlClient
Imports VATGenerator

''' <summary>
''' Checks what the form load and defMain do to the VAT tables, how classConnection answers an empty
''' result and failing statements or logins, and what the Karnataka validation procedure returns for
''' two months.
''' </summary>
Public Class SqlTests
    Inherits MainWindowTests

    <Fact>
    Public Sub LoadRefillsVatRegisterAndDefMainRebuildsVatValues()
        StartAs("RPOS6", "rpos6db", "1")
        UseState("TAMILNADU")
        Sql("insert into vat_register (taxperc) values (99)")
        Sql("insert into QryTaxRates (taxpercentage) values (12.5)")
        Try
            Dim f = OpenMain()
            ' The load rebuilds vat_register from QryTaxRates: the inserted 99 is gone and 12.5
            ' comes in, giving 0, 5, 12.5, 14.5.
            Assert.Equal({0.0, 5, 12.5, 14.5}, Sql("select TAXPERC from vat_register order by 1").Rows.Cast(Of DataRow).Select(Function(r) CDbl(r(0))))

            Dim insert = "insert into vat_values(vv_tax_perc, vv_transamt, vv_taxamt, vv_tag, vv_Discamt, vv_CSTAmt, vv_CSTTaxAmt, vv_WOAmt, vv_WOTaxAmt,vv_Suramt) values (12.5,1000,125,'P', 0,0,0,0,0,0)"
            SQLCONN.ExecuteQry(insert, True, Nothing, 30000)
            ' Two inserts show the identity numbering 1 and 2, which defMain must reset.
            SQLCONN.ExecuteQry(insert, True, Nothing, 30000)
            Dim dt = SQLCONN.GetDataTable("SELECT * FROM VAT_VALUES", Nothing)
            Assert.Equal({1, 2}, dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("vv_autoid"))))
            ' DataTable.Select compares strings without regard to case by default, so 'p' matches
            ' the stored 'P'.
            Assert.Equal(2, dt.Select("VV_TAG = 'p' AND VV_TAX_PERC = 12.5 AND VV_TAXAMT = 125").Length)
            ' Dropped and created again: empty, and numbering starts over.
            f.defMain()
            Assert.Empty(SQLCONN.GetDataTable("SELECT * FROM VAT_VALUES", Nothing).Rows)
            SQLCONN.ExecuteQry(insert, True, Nothing, 30000)
            ' A max of 1 after one insert shows the identity started over.
            Assert.Equal(1, CInt(SQLCONN.GetValueFromTbl("SELECT max(vv_autoid) FROM VAT_VALUES", True, Nothing, 30)))
        Finally
            ' Removes 12.5 from both tables so later tests see three rates again.
            Sql("delete from QryTaxRates where taxpercentage = 12.5")
            Sql("delete from vat_register where taxperc = 12.5")
        End Try
    End Sub

    <Fact>
    Public Sub ConnectionGivesNothingForNoRowAndThrowsOnFailures()
        StartAs("RPOS6", "rpos6db", "1")
        Dim c As New classConnection(dbname)
        Assert.Null(c.GetValueFromTbl("select taxpercentage from QryTaxRates where taxpercentage = 99", True, Nothing, 30))
        ' 208 is SQL Server's invalid object name error; the exception reaches the caller rather
        ' than being swallowed.
        Assert.Equal(208, Assert.Throws(Of SqlException)(Sub() c.ExecuteQry("delete from no_such_table", True, Nothing, 30000)).Number)
        ' The overload without a timeout gives the same kind of answer.
        Assert.Equal(3, CInt(c.GetValueFromTbl("select count(*) from QryTaxRates", True)))
        ' A new classConnection reads the global Pwd, so a wrong one makes the login fail with
        ' 18456; Finally puts it back for later tests.
        Pwd = "wrong"
        Try
            Assert.Equal(18456, Assert.Throws(Of SqlException)(Sub() Call New classConnection(dbname).GetDataTable("select 1", Nothing)).Number)
        Finally
            Pwd = "secret"
        End Try
    End Sub

    ''' <summary>The check call answers SUCCESS@1 for April (A&amp;B Stores, BDH/10402) and SUCCESS for May.</summary>
    <Fact>
    Public Sub ValidationProcedureFindsSpecialCharactersInTheirPeriodOnly()
        StartAs("RPOS6", "rpos6db", "1")
        Sql("update qryvatsalutra2 set cust_name = 'A&B Stores' where bill_no = 'S10408'")
        Dim f As New frmMain
        Dim answers As New List(Of String)
        Using cmd = New classConnection(dbname).getCommand()
            For Each first In {#4/1/2024#, #5/1/2024#}
                ' executeKarnataka reads the period from the globals dtFrom and dtTo, e.g. 1 May
                ' to 31 May 2024.
                dtFrom = first
                dtTo = first.AddMonths(1).AddDays(-1)
                answers.Add(f.executeKarnataka(cmd, 1, 1))
            Next
        End Using
        Assert.Equal({"SUCCESS@1", "SUCCESS"}, answers)
        f.Dispose()
    End Sub
End Class

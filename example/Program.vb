Imports DLL_Connection
Imports DLL_Report

''' <summary>
''' The library's start: creates clsReport as a report screen does and prints what a few of its
''' jobs read from the clinic's database.
''' </summary>
Module Program
    Sub Main()
        Dim rpt As New clsReport("tc", 0)
        Console.WriteLine("Locations:")
        For Each drLocation As DataRowView In rpt.dvLocation()
            Console.WriteLine("  " & drLocation("location_id").ToString & " " & drLocation("location_name").ToString)
        Next
        Console.WriteLine("Payment methods on 2026-12-01:")
        For Each drSummary As DataRowView In rpt.readPayMethodSummary("", "", False, "2026-12-01", "tcma").DataView
            Console.WriteLine("  " & drSummary("pay_method").ToString & " " & drSummary("pay_amount").ToString & " " & drSummary("pat_names").ToString)
        Next
        Console.WriteLine("Prescriptions of registration RB1:")
        Dim dtGS As DataTable = New clsDB("SELECT * FROM general_setting").DataTable
        For Each drPres As DataRow In rpt.fetchPresList("P1", "RB1").DataTable.Rows
            rpt.fillPresRemark(drPres, dtGS, 0, 0)
            Console.WriteLine("  " & drPres("pres_id").ToString & " " & drPres("pres_day").ToString)
        Next
    End Sub
End Module

' The reports and stored procedures that ReadXMLFile reads from ESSetup.xml, used from index 1.
Module Globals

    Public Structure ReportEntry
        Public sName As String
        Public sRDL As String
        Public bHidden As Boolean
        Public iLink As Integer
        Public iNumSQL As Integer
        Public iSQLEntryPoint As Integer
    End Structure

    Public Structure SQLEntry
        Public sName As String
        Public sDeclare As String
        Public sSQL As String
        Public sType As String
    End Structure

    Public giReportCount As Integer
    ''' <summary>
    ''' Declared without bounds, so this stays Nothing until ReDim sizes it; ReportEntry is a
    ''' Structure, so changing a field of a copied element leaves the array's element unchanged.
    ''' </summary>
    Public gsListofReports() As ReportEntry
    Public giTotalSQL As Integer
    Public goSQL() As SQLEntry
    Public gbUninstallMOFEdit As Boolean

End Module

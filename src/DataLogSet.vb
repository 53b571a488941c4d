''' <summary>
''' Typed data set behind the grid. DataTable1BindingSource binds to its table DataTable1, whose
''' columns are the ones the grid's columns name in DataPropertyName.
''' </summary>
Public Class DataLogSet
    Inherits DataSet

    Public ReadOnly DataTable1 As New DataTable1DataTable

    Public Sub New()
        Tables.Add(DataTable1)
    End Sub

    ''' <summary>
    ''' One row per reading: the time it was taken, the temperature and the humidity.
    ''' </summary>
    Public Class DataTable1DataTable
        Inherits DataTable

        Public Sub New()
            MyBase.New("DataTable1")
            Columns.Add("YearData", GetType(Integer))
            Columns.Add("MonthData", GetType(Integer))
            Columns.Add("DayData", GetType(Integer))
            Columns.Add("HourData", GetType(Integer))
            Columns.Add("MinData", GetType(Integer))
            Columns.Add("TempData", GetType(Single))
            Columns.Add("HrData", GetType(Single))
        End Sub

        Public Sub AddDataTable1Row(YearData As Integer, MonthData As Integer, DayData As Integer, HourData As Integer, _
                                    MinData As Integer, TempData As Single, HrData As Single)
            Rows.Add(YearData, MonthData, DayData, HourData, MinData, TempData, HrData)
        End Sub
    End Class
End Class

''' <summary>
''' Builds a small testDataSet of two employees and their working days, linking each day to its
''' employee row. It then prints the name found under key "2", followed by each employee's ID, name
''' and comma-separated days in table order.
''' </summary>
Module Program
    Sub Main()
        Dim data As New testDataSet()
        Dim ann = data.Employees.AddEmployeesRow("1", "Ann")
        Dim bob = data.Employees.AddEmployeesRow("2", "Bob")
        data.WorkingDays.AddWorkingDaysRow(ann, "Monday")
        data.WorkingDays.AddWorkingDaysRow(ann, "Tuesday")
        data.WorkingDays.AddWorkingDaysRow(bob, "Friday")

        Console.WriteLine("Employee 2 is " & data.Employees.FindByID("2").Name)
        For Each employee As testDataSet.EmployeesRow In data.Employees
            Dim days = employee.GetWorkingDaysRows().Select(Function(day) day.WorkingDay)
            Console.WriteLine(employee.ID & " " & employee.Name & ": " & String.Join(", ", days))
        Next
    End Sub
End Module

' The ZENLANIX example, written as a compiled Small Basic program would be:
'   price = 12
'   count = 3
'   SmallBasic.Call("DoublePrice")
'   total = SmallBasic.MathEval("price * count + 1")
'   Settings.Set("language", "cs")
'   file = Program.Directory + "/example.data"
'   writer = DataFile.CreateNewFileWriter(file, "true")
'   DataFile.WriteVariable(writer, total)
'   days[1] = "Monday"
'   days[2] = "Tuesday"
'   DataFile.WriteArray(writer, days)
'   DataFile.CloseDataFile(writer)
'   reader = DataFile.CreateNewFileReader(file)
'   doc = Xml.LoadXMLString("<week><day n='1'>Monday</day><day n='2'>Tuesday</day></week>")
'   Sub DoublePrice
'     price = price * 2
'   EndSub
' Its private fields are the program's variables and its private subs its subs, which
' ZENLANIX.SmallBasic finds in the entry module.
Imports Microsoft.SmallBasic.Library

Module SmallBasicProgram
    Private price, count, total, file, writer, days, reader, doc As Primitive

    Friend Sub Main()
        price = 12
        count = 3
        ZENLANIX.SmallBasic.Call("DoublePrice")
        Console.WriteLine("SmallBasic.Call(""DoublePrice"") made price " & CStr(price))
        total = ZENLANIX.SmallBasic.MathEval("price * count + 1")
        Console.WriteLine("SmallBasic.MathEval(""price * count + 1"") answered " & CStr(total))
        ZENLANIX.Settings.Set("language", "cs")
        Console.WriteLine("Settings.Get(""language"") answered " & CStr(ZENLANIX.Settings.Get("language")))
        file = Program.Directory + "/example.data"
        writer = ZENLANIX.DataFile.CreateNewFileWriter(file, "true")
        ZENLANIX.DataFile.WriteVariable(writer, total)
        days = Primitive.SetArrayValue("Monday", days, 1)
        days = Primitive.SetArrayValue("Tuesday", days, 2)
        ZENLANIX.DataFile.WriteArray(writer, days)
        ZENLANIX.DataFile.CloseDataFile(writer)
        reader = ZENLANIX.DataFile.CreateNewFileReader(file)
        Console.WriteLine("DataFile read back " & CStr(ZENLANIX.DataFile.ReadVariable(reader)) & " and " & CStr(ZENLANIX.DataFile.ReadArray(reader)))
        ZENLANIX.DataFile.CloseDataFile(reader)
        doc = ZENLANIX.Xml.LoadXMLString("<week><day n='1'>Monday</day><day n='2'>Tuesday</day></week>")
        Console.WriteLine("Xml.GetInnerText of day 2 answered " & CStr(ZENLANIX.Xml.GetInnerText(ZENLANIX.Xml.GetNode(doc, "/week/day[@n='2']"))))
    End Sub

    Private Sub DoublePrice()
        price = price * 2
    End Sub
End Module

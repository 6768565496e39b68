' The start example: does the host program's part for the plug-in and no more. It creates the data source and a
' plan, the BaudokMain plug-in, calls InitializePlugIn, shows the plug-in in a window and hands it XMLDocChanged.
' Under Mono it stops where WPF begins (the ElementHost in BaudokMain); on Windows it shows the panel.
Imports TORTERIO.XMLStructure
Imports TORTERIO.XMLStructure.XMLDocument

Namespace HostApp
    Module Program
        <STAThread>
        Sub Main()
            Application.EnableVisualStyles()

            Dim ds As New TORTERIODataSource
            ds.DataSet.Tables("MODUL_TEXT").Rows.Add("Baudokumentation", "PlugInUeberschrift", "Baudokumentation")
            ds.DataSet.Tables("MODUL_TEXT").Rows.Add("Baudokumentation", "HeaderUeberschrift", "Baudokumentation")
            XMLProject.ActiveProject.DefaultDataSource = ds
            TORTERIO.BLL.FMBauDoku.DataSource = ds
            TORTERIO.PlugInLib.PlugInManager.Instance.PlugIns(GetType(GarlaRen.BaudokMain).FullName) = New TORTERIO.PlugInLib.PlugInEntry

            XMLDoc.CurrentXMLDoc = New XMLDoc With {.XMLPath = IO.Path.Combine(IO.Path.GetTempPath, "Plan1.xml"), .DWGPath = IO.Path.Combine(IO.Path.GetTempPath, "Plan1.dwg")}
            XMLDoc.MainXMLDoc = XMLDoc.CurrentXMLDoc

            Dim plugIn As New GarlaRen.BaudokMain With {.Dock = DockStyle.Fill}
            plugIn.InitializePlugIn(XMLDoc.CurrentXMLDoc.GraphDoc, XMLDoc.CurrentXMLDoc)

            Dim window As New Form With {.Text = "Baudokumentation", .Width = 1000, .Height = 800}
            window.Controls.Add(plugIn)
            AddHandler window.Shown, Sub() plugIn.XMLDocChanged(XMLDoc.CurrentXMLDoc)
            Application.Run(window)
        End Sub
    End Module
End Namespace

' Builds the server-instance part of the documentation tree as an InstancePropertySet element,
' with one ServerProperty section for each kind of server-level object: server properties,
' parameters, alerts, backup devices, credentials, jobs, linked servers, logins, operators, server
' roles and server triggers. Each section first asks ServerQueries for a name string and leaves
' itself out when that is Nothing. Most sections then fetch their result-set queries from
' QueriesProxy, run one through ProcessQuery, and keep only rows whose ID is among those
' GetSelectedObjectIds returns for that category. Sections run in a fixed order, each in its own
' Try, so a failure sets HasErrors, is logged, and the next section still runs. The root is
' returned only when at least one section made it in.
Imports DocumenterTypes
Imports ErrorLibrary
Imports ObjectSelectorComponent
Imports SqlDocQueries
Imports SqlTools

Partial Public Class DocumenterHtml
    ''' <summary>
    ''' Every section shares one header shape: a ServerProperty, then a Property, then a Value. The
    ''' Value's Name attribute holds the string a ServerQueries method returned, its
    ''' DocumentedBySelector attribute is "true", and its text names the category. Sections with
    ''' selectable objects also get children built from their selected rows, and backup devices and
    ''' jobs nest further detail below those.
    ''' </summary>
    Private Function GetServerInstanceElement() As XElement
        ' The empty namespace makes every name below an unqualified XML name, so elements built
        ' from plain strings such as "Alert" or "JobStep" get the same names as ones built through
        ' ns.
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        Dim serverPropertyElementName = ns.GetName("ServerProperty")
        Dim propertyElementName = ns.GetName("Property")
        Dim valueElementName = ns.GetName("Value")
        Dim nameAttributeName = ns.GetName("Name")
        Dim documentedBySelectorAttributeName = ns.GetName("DocumentedBySelector")
        Dim instancePropertySetElementName = ns.GetName("InstancePropertySet")
        Dim jobElementName = ns.GetName("Job")
        Dim triggerElementName = ns.GetName("Trigger")
        ' XName values are atomized, so name is the same XName as instancePropertySetElementName,
        ' and name2 the same as serverPropertyElementName.
        Dim name = ns.GetName("InstancePropertySet")
        Dim name2 = ns.GetName("ServerProperty")
        ' One attribute instance is used by both the ServerProperty and Parameter values. When an
        ' XAttribute that already has a parent is added to another element, LINQ to XML adds a
        ' copy, so the second use does not take it from the first.
        Dim documentedBySelectorAttribute = New XAttribute(ns.GetName("DocumentedBySelector"), "true")
        Dim element As XElement = New XElement(name)
        ' All query calls go through this one ServerQueries built over this documenter; each
        ' category method returns the string used as that section's Name.
        Dim sQLQueries = New ServerQueries(Me)
        Dim dictionary = New Dictionary(Of String, String)()
        Dim element2 As String
        ' A failing query costs only its own section. Each section adds its element to the root as
        ' its last step, so a failure part-way leaves no half-built section behind.
        Try
            element2 = sQLQueries.ServerProperties()
            If element2 IsNot Nothing Then
                dictionary.Add("ServerProperty", element2)
                ' Text and attributes can be mixed in the argument list; LINQ to XML puts the
                ' attributes in the attribute list and only "ServerProperty" becomes content.
                element.Add(New XElement(name2, New XElement(propertyElementName, New XElement(valueElementName,
                    "ServerProperty", documentedBySelectorAttribute, New XAttribute("Name", element2)))))
            End If
        Catch ex As Exception
            ' The exception is logged rather than rethrown, so the caller still gets the sections
            ' that succeeded; this method never clears HasErrors.
            HasErrors = True
            ErrorLogger.Log(ex)
        End Try

        Dim element3 As String
        Try
            element3 = sQLQueries.Parameters()
            If element3 IsNot Nothing Then
                dictionary.Add("Parameter", element3)
                element.Add(New XElement(name2, New XElement(propertyElementName, New XElement(valueElementName,
                    "Parameter", documentedBySelectorAttribute, New XAttribute("Name", element3)))))
            End If
        Catch ex2 As Exception
            HasErrors = True
            ErrorLogger.Log(ex2)
        End Try

        Dim element4 As String
        Try
            element4 = sQLQueries.Alerts()
            If element4 IsNot Nothing Then
                dictionary.Add("Alert", element4)
                ' If GetQueries returns Nothing, the whole alert section is left out, header
                ' included, even though a name string was found.
                Dim documentedObjectResultSetArray = sQLQueries._Documenter.QueriesProxy.GetQueries(DocumentedTypes.Alert)
                If documentedObjectResultSetArray IsNot Nothing Then
                    ' The bracketed label picks which category's selected IDs come back; only rows
                    ' with those IDs survive the join below.
                    Dim selectedObjectIds = QueriesProxy.GetSelectedObjectIds("[Alerts]")
                    ' Join is an inner join on Value.ID that keeps the query's row order and drops
                    ' rows with no selected ID. Rows A, B, C joined with selected IDs [C, A] give
                    ' A then C, and a selected ID listed twice yields its row twice. The join is
                    ' deferred, so it runs again each time it is enumerated.
                    Dim enumerable = sQLQueries.ProcessQuery("Alerts", documentedObjectResultSetArray, 0,
                        "InstancePropertySet", Nothing).Join(selectedObjectIds, Function(o) o.Value.ID,
                        Function(i) i, Function(o, i) o).AsEnumerable()
                    Dim newX As XElement
                    newX = New XElement(serverPropertyElementName,
                        New XElement(propertyElementName,
                            New XElement(valueElementName,
                                New XAttribute(nameAttributeName, element4),
                                New XAttribute(documentedBySelectorAttributeName, "true"),
                                "Alert")))

                    ' One Alert element per joined row, named by its ID, is passed along with the
                    ' joined rows to forEachInRddForEachInRd. XContainer.Add enumerates any
                    ' sequence it receives at once, so deferred work in its result runs here,
                    ' inside this Try.
                    newX.Add(forEachInRddForEachInRd(enumerable.[Select](Function(i)
                                                                             Return New XElement("Alert",
                                                                                 New XAttribute(nameAttributeName,
                                                                                 i.Value.ID))
                                                                         End Function), enumerable))

                    Dim node As XElement = newX
                    element.Add(node)
                End If
            End If
        Catch ex3 As Exception
            HasErrors = True
            ErrorLogger.Log(ex3)
        End Try

        Dim element5 As String
        Try
            ' Backup devices get a deeper tree than other sections: each selected device becomes a
            ' ServerProperty inside a nested InstancePropertySet, with its file-path rows below
            ' it.
            element5 = sQLQueries.BackupDevices()
            If element5 IsNot Nothing Then
                dictionary.Add("BackupDevice", element5)
                Dim documentedObjectResultSetArray2 = sQLQueries._Documenter.QueriesProxy.GetQueries(DocumentedTypes.BackupDevice)
                If documentedObjectResultSetArray2 IsNot Nothing Then
                    Dim selectedObjectIds2 = QueriesProxy.GetSelectedObjectIds("[Backup Devices]")
                    ' Two named queries run over the same query array. This one, joined with the
                    ' selected IDs, gives the devices to list. The next gives file-path rows that
                    ' are not filtered by selection and are matched to devices by ID inside the
                    ' loop.
                    Dim enumerable2 = sQLQueries.ProcessQuery("BackupDevices_Documentation", documentedObjectResultSetArray2, 0,
                        "InstancePropertySet", Nothing).Join(selectedObjectIds2, Function(o) o.Value.ID,
                        Function(i) i, Function(o, i) o).AsEnumerable()
                    Dim dictionary2 = sQLQueries.ProcessQuery("BackupDevices_FilePaths", documentedObjectResultSetArray2,
                        0, "InstancePropertySet", Nothing)
                    ' The header is built in steps so that element7 can later be appended to
                    ' element6, after its Property element.
                    Dim element6 = New XElement(serverPropertyElementName)
                    Dim propertyElement = New XElement(propertyElementName)
                    propertyElement.Add(New XElement(valueElementName, New XAttribute(nameAttributeName, element5),
                        New XAttribute(documentedBySelectorAttributeName, "true"),
                        New XText("BackupDevice")))
                    element6.Add(propertyElement)

                    ' Count() enumerates the join here and For Each enumerates it again. With no
                    ' selected devices the header is still added, but without a nested
                    ' InstancePropertySet.
                    If enumerable2.Count() > 0 Then
                        Dim element7 = New XElement(instancePropertySetElementName)
                        For Each item In enumerable2
                            ' ProcessColumn and ResultSetColumn.GetValue are called twice with the
                            ' same arguments, once for the Name attribute and once for the text.
                            ' Joining the Name value with empty strings turns a Nothing result
                            ' into an empty string, which the XAttribute constructor accepts where
                            ' it would reject Nothing.
                            element7.Add(New XElement(serverPropertyElementName,
                                New XElement(propertyElementName,
                                    New XElement(valueElementName,
                                        New XAttribute(nameAttributeName, "" & ResultSetColumn.GetValue(
                                            sQLQueries.ProcessColumn("", item),
                                            New DocumentationType() {}) & ""),
                                        New XAttribute(documentedBySelectorAttributeName, "true"),
                                        New XText(ResultSetColumn.GetValue(sQLQueries.ProcessColumn("", item),
                                            New DocumentationType() {}))))))
                            ' Deferred filter over every file-path row whose ID equals this
                            ' device's ID. Count() and Select each enumerate it, so dictionary2 is
                            ' scanned twice per device.
                            Dim properties = From i In dictionary2
                                             Where i.Value.ID = item.Value.ID
                                             Select i
                            If properties.Count() > 0 Then
                                ' Descendants walks element7 in document order, so Last() is the
                                ' device element added just above: it is element7's last child and
                                ' holds no ServerProperty of its own. For devices D1 then D2, on
                                ' D2's pass Last() is D2 even though D1 already holds nested
                                ' ServerProperty elements that come before it.
                                Dim lastServerProperty = element7.Descendants(serverPropertyElementName).Last()
                                ' Below the device goes an InstancePropertySet holding a
                                ' ServerProperty with an empty Name and empty text. That
                                ' ServerProperty holds an InstancePropertySet with one
                                ' ServerProperty per matching path row. Since the rows were
                                ' filtered on the device's ID, each one is named with that ID:
                                ' three path rows for D1 give three ServerProperty elements named
                                ' D1.
                                lastServerProperty.Add(New XElement(instancePropertySetElementName,
                                    New XElement(serverPropertyElementName,
                                        New XElement(propertyElementName,
                                            New XElement(valueElementName,
                                                New XAttribute(nameAttributeName, ""),
                                                New XText(""))),
                                        New XElement(instancePropertySetElementName,
                                            properties.Select(Function(p)
                                                                  Return New XElement(serverPropertyElementName,
                                                                      New XAttribute(nameAttributeName,
                                                                      p.Value.ID))
                                                              End Function)))))
                            End If
                        Next

                        element6.Add(element7)
                    End If

                    ' The section is added only after every device is processed, so an exception
                    ' in the loop leaves no backup-device section in the root.
                    element.Add(element6)
                End If
            End If
        Catch ex4 As Exception
            HasErrors = True
            ErrorLogger.Log(ex4)
        End Try

        Dim element8 As String
        Try
            ' Credentials follow the alert pattern: a header, a selection join on a documentation
            ' query, and one Credential element per joined row.
            element8 = sQLQueries.Credentials()
            If element8 IsNot Nothing Then
                dictionary.Add("Credential", element8)
                Dim documentedObjectResultSetArray3 = sQLQueries._Documenter.QueriesProxy.GetQueries(DocumentedTypes.Credential)
                If documentedObjectResultSetArray3 IsNot Nothing Then
                    Dim selectedObjectIds3 = QueriesProxy.GetSelectedObjectIds("[Credentials]")
                    Dim enumerable3 = sQLQueries.ProcessQuery("Credentials_Documentation", documentedObjectResultSetArray3, 0,
                        "InstancePropertySet", Nothing).Join(selectedObjectIds3, Function(o) o.Value.ID,
                        Function(i) i, Function(o, i) o).AsEnumerable()
                    Dim x2 = New XElement(serverPropertyElementName,
                        New XElement(propertyElementName,
                            New XElement(valueElementName,
                                New XAttribute(nameAttributeName, element8),
                                New XAttribute(documentedBySelectorAttributeName, "true"),
                                "Credential")))

                    x2.Add(forEachInRddForEachInRd(enumerable3.[Select](Function(i)
                                                                            Return New XElement("Credential",
                                                                                New XAttribute(nameAttributeName,
                                                                                i.Value.ID))
                                                                        End Function), enumerable3))

                    element.Add(x2)
                End If
            End If
        Catch ex5 As Exception
            HasErrors = True
            ErrorLogger.Log(ex5)
        End Try

        Dim element9 As String
        Try
            element9 = sQLQueries.Jobs()
            If element9 IsNot Nothing Then
                dictionary.Add("Job", element9)
                Dim documentedObjectResultSetArray4 = sQLQueries._Documenter.QueriesProxy.GetQueries(DocumentedTypes.Job)
                If documentedObjectResultSetArray4 IsNot Nothing Then
                    Dim selectedObjectIds4 = QueriesProxy.GetSelectedObjectIds("[Jobs]")
                    Dim source = sQLQueries.ProcessQuery("Jobs_Documentation", documentedObjectResultSetArray4, 0,
                        "InstancePropertySet", Nothing).Join(selectedObjectIds4, Function(o) o.Value.ID,
                        Function(i) i, Function(o, i) o).AsEnumerable()

                    Dim newXa As XElement

                    newXa = New XElement(serverPropertyElementName,
                        New XElement(propertyElementName,
                            New XElement(valueElementName,
                                New XAttribute(nameAttributeName, element9),
                                New XAttribute(documentedBySelectorAttributeName, "true"),
                                "Job")))

                    ' ProcessQuery for Jobs_Steps and JobStep_Property runs again for every job
                    ' inside Let, and each result is scanned for that job's ID. With 5
                    ' selected jobs that is 10 extra ProcessQuery calls. The query is
                    ' deferred, so those calls happen when jobElements is enumerated, not
                    ' here.
                    Dim jobElements = From job In source
                                      Let jobSteps = sQLQueries.ProcessQuery("Jobs_Steps", documentedObjectResultSetArray4, 0,
                                          "InstancePropertySet", Nothing).Where(Function(s) s.Value.ID = job.Value.ID)
                                      Let jobStepProperties = sQLQueries.ProcessQuery("JobStep_Property",
                                          documentedObjectResultSetArray4, 0, "InstancePropertySet",
                                          Nothing).Where(Function(p) p.Value.ID = job.Value.ID)
                                      Select New XElement(jobElementName,
                                          New XAttribute(nameAttributeName, job.Value.ID),
                                          jobSteps.Select(Function(s) New XElement("JobStep",
                                              New XAttribute(nameAttributeName, s.Value.ID))),
                                          jobStepProperties.Select(Function(p) New XElement("JobStep_Property",
                                              New XAttribute(nameAttributeName, p.Value.ID))))

                    ' Each Job element holds one JobStep and one JobStep_Property child per
                    ' matching row. Since rows are matched on the job's ID, every child is named
                    ' with the job's own ID: a job J with three step rows gives three JobStep
                    ' elements named J. Because Add enumerates at once, the repeated ProcessQuery
                    ' calls run inside this Try.
                    newXa.Add(forEachInRddForEachInRd(jobElements, source))

                    Dim node As XElement = newXa
                    element.Add(node)
                End If
            End If
        Catch ex6 As Exception
            HasErrors = True
            ErrorLogger.Log(ex6)
        End Try

        Dim element10 As String
        Try
            ' Linked servers, logins, operators and server roles repeat the alert pattern, each
            ' with its own query name, bracketed selection label and child element name.
            element10 = sQLQueries.LinkedServers()
            If element10 IsNot Nothing Then
                dictionary.Add("LinkedServer", element10)
                Dim documentedObjectResultSetArray5 =
                        sQLQueries._Documenter.QueriesProxy.GetQueries(DocumentedTypes.LinkedServer)
                If documentedObjectResultSetArray5 IsNot Nothing Then
                    Dim selectedObjectIds5 = QueriesProxy.GetSelectedObjectIds("[Linked Servers]")
                    Dim enumerable4 = sQLQueries.ProcessQuery("LinkedServers_Documentation", documentedObjectResultSetArray5, 0,
                        "InstancePropertySet", Nothing).Join(selectedObjectIds5, Function(o) o.Value.ID,
                        Function(i) i, Function(o, i) o).AsEnumerable()
                    Dim x3 = New XElement(serverPropertyElementName,
                        New XElement(propertyElementName,
                            New XElement(valueElementName,
                                New XAttribute(nameAttributeName, element10),
                                New XAttribute(documentedBySelectorAttributeName, "true"),
                                "LinkedServer")))

                    x3.Add(forEachInRddForEachInRd(enumerable4.[Select](Function(i)
                                                                            Return New XElement("LinkedServer",
                                                                                New XAttribute(nameAttributeName,
                                                                                i.Value.ID))
                                                                        End Function), enumerable4))

                    element.Add(x3)
                End If
            End If
        Catch ex7 As Exception
            HasErrors = True
            ErrorLogger.Log(ex7)
        End Try

        Dim element11 As String
        Try
            element11 = sQLQueries.Logins()
            If element11 IsNot Nothing Then
                dictionary.Add("Login", element11)
                Dim documentedObjectResultSetArray6 = sQLQueries._Documenter.QueriesProxy.GetQueries(DocumentedTypes.Login)
                If documentedObjectResultSetArray6 IsNot Nothing Then
                    Dim selectedObjectIds6 = QueriesProxy.GetSelectedObjectIds("[Logins]")
                    Dim enumerable5 = sQLQueries.ProcessQuery("Logins_Documentation", documentedObjectResultSetArray6, 0,
                        "InstancePropertySet", Nothing).Join(selectedObjectIds6, Function(o) o.Value.ID,
                        Function(i) i, Function(o, i) o).AsEnumerable()
                    Dim x4 = New XElement(serverPropertyElementName,
                        New XElement(propertyElementName,
                            New XElement(valueElementName,
                                New XAttribute(nameAttributeName, element11),
                                New XAttribute(documentedBySelectorAttributeName, "true"),
                                "Login")))

                    x4.Add(forEachInRddForEachInRd(enumerable5.[Select](Function(i)
                                                                            Return New XElement("Login",
                                                                                New XAttribute(nameAttributeName,
                                                                                i.Value.ID))
                                                                        End Function), enumerable5))

                    element.Add(x4)
                End If
            End If
        Catch ex8 As Exception
            HasErrors = True
            ErrorLogger.Log(ex8)
        End Try

        Dim element12 As String
        Try
            element12 = sQLQueries.Operators()
            If element12 IsNot Nothing Then
                dictionary.Add("Operator", element12)
                Dim documentedObjectResultSetArray7 =
                        sQLQueries._Documenter.QueriesProxy.GetQueries(DocumentedTypes.Operator)
                If documentedObjectResultSetArray7 IsNot Nothing Then
                    Dim selectedObjectIds7 = QueriesProxy.GetSelectedObjectIds("[Operators]")
                    Dim enumerable6 = sQLQueries.ProcessQuery("Operators_Documnetation", documentedObjectResultSetArray7, 0,
                        "InstancePropertySet", Nothing).Join(selectedObjectIds7, Function(o) o.Value.ID,
                        Function(i) i, Function(o, i) o).AsEnumerable()
                    Dim x5 = New XElement(serverPropertyElementName,
                        New XElement(propertyElementName,
                            New XElement(valueElementName,
                                New XAttribute(nameAttributeName, element12),
                                New XAttribute(documentedBySelectorAttributeName, "true"),
                                "Operator")))

                    x5.Add(forEachInRddForEachInRd(enumerable6.[Select](Function(i)
                                                                            Return New XElement("Operator",
                                                                                New XAttribute(nameAttributeName,
                                                                                i.Value.ID))
                                                                        End Function), enumerable6))

                    element.Add(x5)
                End If
            End If
        Catch ex9 As Exception
            HasErrors = True
            ErrorLogger.Log(ex9)
        End Try

        Dim element13 As String
        Try
            element13 = sQLQueries.ServerRoles()
            If element13 IsNot Nothing Then
                dictionary.Add("ServerRole", element13)
                Dim documentedObjectResultSetArray8 =
                        sQLQueries._Documenter.QueriesProxy.GetQueries(DocumentedTypes.ServerRole)
                If documentedObjectResultSetArray8 IsNot Nothing Then
                    Dim selectedObjectIds8 = QueriesProxy.GetSelectedObjectIds("[Server Roles]")
                    Dim enumerable7 = sQLQueries.ProcessQuery("ServerRoles_Documentation", documentedObjectResultSetArray8, 0,
                        "InstancePropertySet", Nothing).Join(selectedObjectIds8, Function(o) o.Value.ID,
                        Function(i) i, Function(o, i) o).AsEnumerable()
                    Dim x6 = New XElement(serverPropertyElementName,
                        New XElement(propertyElementName,
                            New XElement(valueElementName,
                                New XAttribute(nameAttributeName, element13),
                                New XAttribute(documentedBySelectorAttributeName, "true"),
                                "ServerRole")))

                    x6.Add(forEachInRddForEachInRd(enumerable7.[Select](Function(i)
                                                                            Return New XElement("ServerRole",
                                                                                New XAttribute(nameAttributeName,
                                                                                i.Value.ID))
                                                                        End Function), enumerable7))

                    element.Add(x6)
                End If
            End If
        Catch ex10 As Exception
            HasErrors = True
            ErrorLogger.Log(ex10)
        End Try

        Dim element14 As String
        Try
            ' Server triggers are stored under the key "Trigger", and their children use
            ' triggerElementName instead of a literal string; both give the same unqualified name.
            element14 = sQLQueries.ServerTriggers()
            If element14 IsNot Nothing Then
                dictionary.Add("Trigger", element14)
                Dim documentedObjectResultSetArray9 =
                        sQLQueries._Documenter.QueriesProxy.GetQueries(DocumentedTypes.ServerTriggers)
                If documentedObjectResultSetArray9 IsNot Nothing Then
                    Dim selectedObjectIds9 = QueriesProxy.GetSelectedObjectIds("[Server Triggers]")
                    Dim enumerable8 = sQLQueries.ProcessQuery("ServerTriggers_Main", documentedObjectResultSetArray9, 0,
                        "InstancePropertySet", Nothing).Join(selectedObjectIds9, Function(o) o.Value.ID,
                        Function(i) i, Function(o, i) o).AsEnumerable()
                    Dim x7 = New XElement(serverPropertyElementName,
                        New XElement(propertyElementName,
                            New XElement(valueElementName,
                                New XAttribute(nameAttributeName, element14),
                                New XAttribute(documentedBySelectorAttributeName, "true"),
                                "Trigger")))

                    x7.Add(forEachInRddForEachInRd(enumerable8.[Select](Function(i)
                                                                            Return New XElement(triggerElementName,
                                                                                New XAttribute(nameAttributeName,
                                                                                i.Value.ID))
                                                                        End Function), enumerable8))

                    element.Add(x7)
                End If
            End If
        Catch ex11 As Exception
            HasErrors = True
            ErrorLogger.Log(ex11)
        End Try

        ' An empty root means every section either returned Nothing or failed. Nothing is returned
        ' instead of an empty element, so callers must test the result before using it.
        If element.Elements().Count > 0 Then
            Return element
        End If

        Return Nothing
    End Function
End Class

Imports System.Configuration.Install
Imports System.ServiceProcess
Imports System.IO
Imports System
Imports System.Security.Cryptography
Imports System.Xml
Imports System.Xml.XPath
Imports System.Drawing.Imaging
Imports System.Net.Mail
Imports System.Math
Imports Microsoft.Win32

Partial Public Class RalraDor
    Inherits System.ServiceProcess.ServiceBase

    'upgrade XML file to new version if necessary
    Sub UpgradeXML(ByVal inputXMLFileName As String)
        'for every new client added : show in graph true, alertsound true, alertok true, alertemail true, alertokemail true

        Try
            ' Brings the settings file to the current format in stages chosen by its
            ' machinesversion, saving after each stage, then adds any top-level settings still
            ' missing. Errors are only logged.
            Dim crlf As String
            Dim myXmlFromString As XmlDocumentFragment
            Dim myXmlString As String
            Dim root As XmlNode
            Dim XMLDoc As XmlDocument = New XmlDocument
            XMLDoc.Load(inputXMLFileName)

            'see XML version
            Dim myMachinesVersion As XmlNode
            myMachinesVersion = XMLDoc.SelectSingleNode("/clients/machinesversion")
            crlf = System.Environment.NewLine
            myXmlString = ""
            myXmlString = crlf

            Dim upgradeGraphColor As Boolean = False
            Dim upgradeEmail As Boolean = False
            ' A file with no machinesversion node is treated as the oldest format and gets every
            ' upgrade stage.
            If Not myMachinesVersion Is Nothing Then
                ' Only known versions set flags. 3.1.0 needs both colours and email, while 3.2.0
                ' and 3.5.0 need email only. 4.0.0 and unknown values skip both stages but still
                ' get the missing defaults further down and the version stamp at the end.
                Select Case myMachinesVersion.InnerText 'earliest version we support is 3.1.0

                    Case "3.1.0"
                        upgradeGraphColor = True
                        upgradeEmail = True
                    Case "3.2.0"
                        upgradeEmail = True
                    Case "3.5.0"
                        upgradeEmail = True
                    Case "4.0.0"
                    Case Else
                        'found unknown XML format, quit ?
                End Select
            Else
                'original XML format version 3.0.0 did not store the machines version so we just assume it is something pre 3.1 cause it can not be 3.x+
                myXmlString = myXmlString + "<lossalertsound>true</lossalertsound>" + crlf + "<lossalertoksound>true</lossalertoksound>" + crlf + "<lossalertemail>true</lossalertemail>" + crlf + "<lossalertokemail>true</lossalertokemail>" + crlf
                ' Each colour entry is a name with red, green and blue components from 0 to 255.
                myXmlString = myXmlString + "<color>" + crlf + "<colorname>grid</colorname>" + crlf + "<colorred>100</colorred>" + crlf + "<colorgreen>100</colorgreen>" + crlf + "<colorblue>100</colorblue>" + crlf + "</color>" + crlf
                myXmlString = myXmlString + "<color>" + crlf + "<colorname>header</colorname>" + crlf + "<colorred>255</colorred>" + crlf + "<colorgreen>255</colorgreen>" + crlf + "<colorblue>255</colorblue>" + crlf + "</color>" + crlf
                myXmlString = myXmlString + "<color>" + crlf + "<colorname>heartbeatrow</colorname>" + crlf + "<colorred>50</colorred>" + crlf + "<colorgreen>0</colorgreen>" + crlf + "<colorblue>0</colorblue>" + crlf + "</color>" + crlf
                myXmlString = myXmlString + "<color>" + crlf + "<colorname>heartbeattext</colorname>" + crlf + "<colorred>255</colorred>" + crlf + "<colorgreen>150</colorgreen>" + crlf + "<colorblue>150</colorblue>" + crlf + "</color>" + crlf
                myXmlString = myXmlString + "<color>" + crlf + "<colorname>heartbeatofflineglobalrow</colorname>" + crlf + "<colorred>128</colorred>" + crlf + "<colorgreen>128</colorgreen>" + crlf + "<colorblue>128</colorblue>" + crlf + "</color>" + crlf
                myXmlString = myXmlString + "<color>" + crlf + "<colorname>heartbeatofflineglobaltext</colorname>" + crlf + "<colorred>255</colorred>" + crlf + "<colorgreen>255</colorgreen>" + crlf + "<colorblue>255</colorblue>" + crlf + "</color>" + crlf
                myXmlString = myXmlString + "<color>" + crlf + "<colorname>normalrow</colorname>" + crlf + "<colorred>0</colorred>" + crlf + "<colorgreen>0</colorgreen>" + crlf + "<colorblue>0</colorblue>" + crlf + "</color>" + crlf
                myXmlString = myXmlString + "<color>" + crlf + "<colorname>normaltext</colorname>" + crlf + "<colorred>255</colorred>" + crlf + "<colorgreen>255</colorgreen>" + crlf + "<colorblue>0</colorblue>" + crlf + "</color>" + crlf
                myXmlString = myXmlString + "<color>" + crlf + "<colorname>offlinerow</colorname>" + crlf + "<colorred>255</colorred>" + crlf + "<colorgreen>0</colorgreen>" + crlf + "<colorblue>0</colorblue>" + crlf + "</color>" + crlf
                myXmlString = myXmlString + "<color>" + crlf + "<colorname>offlinetext</colorname>" + crlf + "<colorred>255</colorred>" + crlf + "<colorgreen>255</colorgreen>" + crlf + "<colorblue>255</colorblue>" + crlf + "</color>" + crlf
                myXmlString = myXmlString + "<color>" + crlf + "<colorname>latencysoundthresholdrow</colorname>" + crlf + "<colorred>255</colorred>" + crlf + "<colorgreen>255</colorgreen>" + crlf + "<colorblue>0</colorblue>" + crlf + "</color>" + crlf
                myXmlString = myXmlString + "<color>" + crlf + "<colorname>latencysoundthresholdtext</colorname>" + crlf + "<colorred>0</colorred>" + crlf + "<colorgreen>0</colorgreen>" + crlf + "<colorblue>0</colorblue>" + crlf + "</color>" + crlf
                myXmlString = myXmlString + "<color>" + crlf + "<colorname>latencyemailthresholdrow</colorname>" + crlf + "<colorred>255</colorred>" + crlf + "<colorgreen>165</colorgreen>" + crlf + "<colorblue>0</colorblue>" + crlf + "</color>" + crlf
                myXmlString = myXmlString + "<color>" + crlf + "<colorname>latencyemailthresholdtext</colorname>" + crlf + "<colorred>0</colorred>" + crlf + "<colorgreen>0</colorgreen>" + crlf + "<colorblue>0</colorblue>" + crlf + "</color>" + crlf
                myXmlString = myXmlString + "<color>" + crlf + "<colorname>losssoundthresholdrow</colorname>" + crlf + "<colorred>135</colorred>" + crlf + "<colorgreen>206</colorgreen>" + crlf + "<colorblue>250</colorblue>" + crlf + "</color>" + crlf
                myXmlString = myXmlString + "<color>" + crlf + "<colorname>losssoundthresholdtext</colorname>" + crlf + "<colorred>0</colorred>" + crlf + "<colorgreen>0</colorgreen>" + crlf + "<colorblue>0</colorblue>" + crlf + "</color>" + crlf
                myXmlString = myXmlString + "<color>" + crlf + "<colorname>lossemailthresholdrow</colorname>" + crlf + "<colorred>0</colorred>" + crlf + "<colorgreen>0</colorgreen>" + crlf + "<colorblue>255</colorblue>" + crlf + "</color>" + crlf
                myXmlString = myXmlString + "<color>" + crlf + "<colorname>lossemailthresholdtext</colorname>" + crlf + "<colorred>255</colorred>" + crlf + "<colorgreen>255</colorgreen>" + crlf + "<colorblue>255</colorblue>" + crlf + "</color>" + crlf

                ' Both heartbeat clients get the same limits, and each reset threshold sits just
                ' below its threshold. For example, the latency sound alert triggers at 150 and
                ' resets at 140.
                myXmlString = myXmlString + "<client>" + crlf + "<name>Primary Heartbeat</name>" + crlf + "<address>internic.net</address>" + crlf + "<offlinealertsoundlimit>60</offlinealertsoundlimit>" + crlf
                myXmlString = myXmlString + "<offlinealertemaillimit>300</offlinealertemaillimit>" + crlf + "<latencyalertsoundthreshold>150</latencyalertsoundthreshold>" + crlf + "<latencyalertsoundresetthreshold>140</latencyalertsoundresetthreshold>" + crlf
                myXmlString = myXmlString + "<latencyalertsoundlimit>10</latencyalertsoundlimit>" + crlf + "<latencyalertemailthreshold>200</latencyalertemailthreshold>" + crlf + "<latencyalertemailresetthreshold>190</latencyalertemailresetthreshold>" + crlf
                myXmlString = myXmlString + "<latencyalertemaillimit>60</latencyalertemaillimit>" + crlf + "<lossalertsoundthreshold>5</lossalertsoundthreshold>" + crlf + "<lossalertsoundresetthreshold>3</lossalertsoundresetthreshold>" + crlf
                myXmlString = myXmlString + "<lossalertsoundlimit>120</lossalertsoundlimit>" + crlf + "<lossalertemailthreshold>10</lossalertemailthreshold>" + crlf + "<lossalertemailresetthreshold>8</lossalertemailresetthreshold>" + crlf
                myXmlString = myXmlString + "<lossalertemaillimit>120</lossalertemaillimit>" + crlf + "</client>" + crlf

                myXmlString = myXmlString + "<client>" + crlf + "<name>Secondary Heartbeat</name>" + crlf + "<address>bc.net</address>" + crlf + "<offlinealertsoundlimit>60</offlinealertsoundlimit>" + crlf
                myXmlString = myXmlString + "<offlinealertemaillimit>300</offlinealertemaillimit>" + crlf + "<latencyalertsoundthreshold>150</latencyalertsoundthreshold>" + crlf + "<latencyalertsoundresetthreshold>140</latencyalertsoundresetthreshold>" + crlf
                myXmlString = myXmlString + "<latencyalertsoundlimit>10</latencyalertsoundlimit>" + crlf + "<latencyalertemailthreshold>200</latencyalertemailthreshold>" + crlf + "<latencyalertemailresetthreshold>190</latencyalertemailresetthreshold>" + crlf
                myXmlString = myXmlString + "<latencyalertemaillimit>60</latencyalertemaillimit>" + crlf + "<lossalertsoundthreshold>5</lossalertsoundthreshold>" + crlf + "<lossalertsoundresetthreshold>3</lossalertsoundresetthreshold>" + crlf
                myXmlString = myXmlString + "<lossalertsoundlimit>120</lossalertsoundlimit>" + crlf + "<lossalertemailthreshold>10</lossalertemailthreshold>" + crlf + "<lossalertemailresetthreshold>8</lossalertemailresetthreshold>" + crlf
                myXmlString = myXmlString + "<lossalertemaillimit>120</lossalertemaillimit>" + crlf + "</client>" + crlf

                myXmlFromString = XMLDoc.CreateDocumentFragment()
                myXmlFromString.InnerXml = myXmlString
                root = XMLDoc.DocumentElement ' Put the first customer before every other customer
                ' Inserting before the first child puts both heartbeat clients ahead of any
                ' existing client, so Primary Heartbeat is the first client in the file.
                root.InsertBefore(myXmlFromString, root.FirstChild)

                'loop through all machines, add missing nodes with default values if they don't exist (they might exist since clients can have any arbitrary node, so even the ones that never got auto upgrade with past versions would get new values (they can override defaults)
                Dim nodeclientlist As XmlNodeList = XMLDoc.SelectNodes("/clients/client")
                Dim nodeclient, SubClientNode As XmlNode
                For Each nodeclient In nodeclientlist
                    ' lossalertsoundthreshold is the marker for all six loss nodes. A client that
                    ' already has it gets none of them added, even if some of the others are
                    ' missing.
                    SubClientNode = nodeclient.SelectSingleNode("lossalertsoundthreshold")
                    If SubClientNode Is Nothing Then
                        myXmlString = "<lossalertsoundthreshold>5</lossalertsoundthreshold>" + crlf + "<lossalertsoundresetthreshold>3</lossalertsoundresetthreshold>" + crlf
                        myXmlString = myXmlString + "<lossalertsoundlimit>120</lossalertsoundlimit>" + crlf + "<lossalertemailthreshold>10</lossalertemailthreshold>" + crlf + "<lossalertemailresetthreshold>8</lossalertemailresetthreshold>" + crlf
                        myXmlString = myXmlString + "<lossalertemaillimit>120</lossalertemaillimit>" + crlf
                        ' Appending a document fragment moves its children out and leaves it
                        ' empty, so the same fragment can be refilled on each pass.
                        myXmlFromString.InnerXml = myXmlString
                        nodeclient.AppendChild(myXmlFromString)
                    End If

                Next
                ' The oldest format also lacks the 3.2.0 fields and the email layout, so it goes
                ' on to both later stages.
                upgradeGraphColor = True
                upgradeEmail = True
            End If

            If upgradeGraphColor Then
                '1.2.8 and later XML format - at a minimum version 3.2.0 contains these fields so check on this version
                myXmlString = crlf
                ' This stamps 3.2.0, the format that the deviation mode and graph colour fields
                ' belong to.
                myXmlString = myXmlString + "<machinesversion>3.2.0</machinesversion>" + crlf
                myXmlString = myXmlString + "<deviationmode>false</deviationmode>" + crlf
                myXmlString = myXmlString + "<color>" + crlf + "<colorname>graphcolor</colorname>" + crlf + "<colorred>0</colorred>" + crlf + "<colorgreen>0</colorgreen>" + crlf + "<colorblue>255</colorblue>" + crlf + "</color>" + crlf

                myXmlFromString = XMLDoc.CreateDocumentFragment()
                myXmlFromString.InnerXml = myXmlString
                root = XMLDoc.DocumentElement
                root.AppendChild(myXmlFromString)

                ' This saves to MachinesXMLpath, the file the reader below opens, so the reader
                ' sees the nodes added here.
                XMLDoc.Save(MachinesXMLpath)
            End If

            ' This stage runs for 3.1.0, 3.2.0, 3.5.0 and unversioned files. Besides encrypting
            ' the mail texts, it moves the mail settings into an email block and turns each
            ' client's thresholds into alert entries.
            If upgradeEmail Then
                ' Create an instance of XmlReader and call Read method
                'to read the file.
                Using reader As XmlReader = XmlReader.Create(MachinesXMLpath)

                    ' ReadString returns the element text and moves the reader past it. If an
                    ' element name occurs more than once, the encrypted text of the last
                    ' occurrence is kept.
                    While (reader.Read())

                        'encrypt the alert email texts
                        Select Case reader.Name
                            Case "offlineemailsubject"
                                OfflineAlertEmailSubject = Encrypt(reader.ReadString())
                            Case "offlineemailbody"
                                OfflineAlertEmailBody = Encrypt(reader.ReadString())
                            Case "onlineemailsubject"
                                OnlineAlertEmailSubject = Encrypt(reader.ReadString())
                            Case "onlineemailbody"
                                OnlineAlertEmailBody = Encrypt(reader.ReadString())
                            Case "latencyemailsubject"
                                LatencyAlertEmailSubject = Encrypt(reader.ReadString())
                            Case "latencyemailbody"
                                LatencyAlertEmailBody = Encrypt(reader.ReadString())
                            Case "latencyokemailsubject"
                                LatencyAlertEmailResetSubject = Encrypt(reader.ReadString())
                            Case "latencyokemailbody"
                                LatencyAlertEmailResetBody = Encrypt(reader.ReadString())
                            Case "lossemailsubject"
                                LossAlertEmailSubject = Encrypt(reader.ReadString())
                            Case "lossemailbody"
                                LossAlertEmailBody = Encrypt(reader.ReadString())
                            Case "lossokemailsubject"
                                LossAlertEmailResetSubject = Encrypt(reader.ReadString())
                            Case "lossokemailbody"
                                LossAlertEmailResetBody = Encrypt(reader.ReadString())

                        End Select
                    End While
                End Using

                'update the machines XML file with encrypted values
                UpdateXMLNode("/clients/offlineemailsubject", OfflineAlertEmailSubject)
                UpdateXMLNode("/clients/offlineemailbody", OfflineAlertEmailBody)
                UpdateXMLNode("/clients/onlineemailsubject", OnlineAlertEmailSubject)
                UpdateXMLNode("/clients/onlineemailbody", OnlineAlertEmailBody)
                UpdateXMLNode("/clients/latencyemailsubject", LatencyAlertEmailSubject)
                UpdateXMLNode("/clients/latencyemailbody", LatencyAlertEmailBody)
                UpdateXMLNode("/clients/latencyokemailsubject", LatencyAlertEmailResetSubject)
                UpdateXMLNode("/clients/latencyokemailbody", LatencyAlertEmailResetBody)
                UpdateXMLNode("/clients/lossemailsubject", LossAlertEmailSubject)
                UpdateXMLNode("/clients/lossemailbody", LossAlertEmailBody)
                UpdateXMLNode("/clients/lossokemailsubject", LossAlertEmailResetSubject)
                UpdateXMLNode("/clients/lossokemailbody", LossAlertEmailResetBody)

                ' ensure some nodes are there else provide defaults
                CheckAndAppendXML(MachinesXMLpath, "/clients", "/showgraph", "<showgraph>true</showgraph>")
                CheckAndAppendXML(MachinesXMLpath, "/clients", "/webmonitor", "<webmonitor>false</webmonitor>")
                CheckAndAppendXML(MachinesXMLpath, "/clients", "/webmonitorinterval", "<webmonitorinterval>15</webmonitorinterval>")
                CheckAndAppendXML(MachinesXMLpath, "/clients", "/webmonitorpageinterval", "<webmonitorpageinterval>15</webmonitorpageinterval>")
                CheckAndAppendXML(MachinesXMLpath, "/clients", "/webmonitorfilepath", "<webmonitorfilepath>c:\ping.htm</webmonitorfilepath>")

                CheckAndAppendXML(MachinesXMLpath, "/clients", "/color[colorname='graphcolor2']", "<color>" + crlf + "<colorname>graphcolor2</colorname>" + crlf + "<colorred>0</colorred>" + crlf + "<colorgreen>0</colorgreen>" + crlf + "<colorblue>128</colorblue>" + crlf + "</color>" + crlf)

                ' The threshold colours are renamed to numbered levels: sound becomes 1 and email
                ' becomes 2. These old names are the same ones the pre-3.1 branch inserts.
                UpdateXMLNode("/clients/color[colorname='latencysoundthresholdtext']/colorname", "latency1text")
                UpdateXMLNode("/clients/color[colorname='latencysoundthresholdrow']/colorname", "latency1row")
                UpdateXMLNode("/clients/color[colorname='latencyemailthresholdtext']/colorname", "latency2text")
                UpdateXMLNode("/clients/color[colorname='latencyemailthresholdrow']/colorname", "latency2row")
                UpdateXMLNode("/clients/color[colorname='losssoundthresholdtext']/colorname", "loss1text")
                UpdateXMLNode("/clients/color[colorname='losssoundthresholdrow']/colorname", "loss1row")
                UpdateXMLNode("/clients/color[colorname='lossemailthresholdtext']/colorname", "loss2text")
                UpdateXMLNode("/clients/color[colorname='lossemailthresholdrow']/colorname", "loss2row")

                'before we append email nodes per client, we will be pulling the machine/emailserver info, so we need to reload it
                'prior updates at this level are in a new Document fragment and do not show up in the doc until we insert it
                XMLDoc.Load(inputXMLFileName)

                'for each machine, rename and reorganize client alert sound and email thresholds to new nodes and add email server config info per client
                'email server to emailname per client so LP emails are generated as desired. Add missing emailusername and encrypt email pw field

                'XML format : <emailserver>bc.net</emailserver>
                '  new : <email> <emailname>myisp</emailname> <emailserver>mail.isp.com</emailserver><emailfrom>me@isp.com</emailfrom><emailto>you@isp.com</emailto><emailusername>pcauth</emailusername><emailpassword password>ENCRYPTED</emailpassword><emailsmtpport>25</emailsmtpport></email>
                '  add email username, encrypt pw


                myXmlString = "<email>" + crlf

                'parse emailserver field

                Dim emailnamevalue As String
                Dim node As XmlNode
                Dim nodesubchild, alertnode As XmlNode
                node = XMLDoc.SelectSingleNode("/clients")
                nodesubchild = node.SelectSingleNode("emailserver")
                ' The old emailserver text becomes the emailname. It is also reused as the new
                ' emailserver value and as alertemailname on every email alert. emailserver,
                ' emailfrom, emailto and emailsmtpport must all exist here. A missing one makes
                ' InnerText throw, and the Catch ends the upgrade after the saves already made.
                emailnamevalue = nodesubchild.InnerText
                myXmlString = myXmlString + "<emailname>" + emailnamevalue + "</emailname>" + crlf
                nodesubchild.ParentNode.RemoveChild(nodesubchild)


                nodesubchild = node.SelectSingleNode("emailfrom")
                myXmlString = myXmlString + "<emailfrom>" + nodesubchild.InnerText + "</emailfrom>" + crlf
                nodesubchild.ParentNode.RemoveChild(nodesubchild)

                nodesubchild = node.SelectSingleNode("emailto")
                myXmlString = myXmlString + "<emailto>" + nodesubchild.InnerText + "</emailto>" + crlf
                nodesubchild.ParentNode.RemoveChild(nodesubchild)

                ' we can no longer choose value since more than 1 name can correspond to SMTPServer


                myXmlString = myXmlString + "<emailserver>" + emailnamevalue + "</emailserver>" + crlf

                ' Password and username are optional. The password is encrypted before it is
                ' written, and the username is copied as it stands.
                If Not node.SelectSingleNode("emailpassword") Is Nothing Then
                    nodesubchild = node.SelectSingleNode("emailpassword")
                    myXmlString = myXmlString + ("<emailpassword>" & Encrypt(nodesubchild.InnerText) & "</emailpassword>" & crlf)
                    nodesubchild.ParentNode.RemoveChild(nodesubchild)
                End If

                If Not node.SelectSingleNode("emailusername") Is Nothing Then
                    nodesubchild = node.SelectSingleNode("emailusername")
                    myXmlString = myXmlString + "<emailusername>" + nodesubchild.InnerText + "</emailusername>" + crlf
                    nodesubchild.ParentNode.RemoveChild(nodesubchild)
                End If

                nodesubchild = node.SelectSingleNode("emailsmtpport")
                myXmlString = myXmlString + "<emailsmtpport>" + nodesubchild.InnerText + "</emailsmtpport>" + crlf
                nodesubchild.ParentNode.RemoveChild(nodesubchild)

                myXmlString = myXmlString + "</email>" + crlf
                myXmlFromString = XMLDoc.CreateDocumentFragment()
                myXmlFromString.InnerXml = myXmlString
                ' The new email block goes at the end of /clients, after the old mail nodes have
                ' been removed from it.
                node.AppendChild(myXmlFromString)


                'loop through all machines, add missing nodes with default values if they don't exist
                Dim nodeclientlist As XmlNodeList = XMLDoc.SelectNodes("/clients/client")

                Dim nodeclient As XmlNode
                Dim alertcnt As Integer
                ' The counter is not reset per client, so alert ids run across the whole file.
                ' With two clients, the first gets 0 to 8 and the second 9 to 17. Str puts a
                ' leading space before non-negative numbers, so the ids are written as " 0", " 1"
                ' and so on.
                alertcnt = 0
                For Each nodeclient In nodeclientlist

                    '<alert>
                    '    <alerttype>offline</alerttype>
                    '    <alertaction>visual</alertaction>
                    '    <alertthreshold>60</alertthreshold>
                    '    <alertid>1</alertid>
                    '</alert>
                    '<alert>
                    '    <alerttype>offline</alerttype>
                    '    <alertaction>sound</alertaction>
                    '    <alertthreshold>60</alertthreshold>
                    '    <alertid>2</alertid>
                    '</alert>
                    '<alert>
                    '    <alerttype>offline</alerttype>
                    '    <alertaction>email</alertaction>
                    '    <alertthreshold>300</alertthreshold>
                    '    <alertemailname></alertemailname>
                    '    <alertid>3</alertid>
                    '</alert>
                    '<alert>
                    '    <alerttype>latency</alerttype>
                    '    <alertaction>visual</alertaction>
                    '   <alertthreshold>150</alertthreshold>
                    '   <alertresetthreshold>140</alertresetthreshold>
                    '    <alertid>4</alertid>
                    '</alert>
                    '<alert>
                    '    <alerttype>latency</alerttype>
                    '    <alertaction>sound</alertaction>
                    '   <alertthreshold>150</alertthreshold>
                    '   <alertresetthreshold>140</alertresetthreshold>
                    '   <alertlimit>10</alertlimit>
                    '    <alertid>5</alertid>
                    '</alert>
                    '<alert>
                    '    <alerttype>latency</alerttype>
                    '    <alertaction>email</alertaction>
                    '   <alertthreshold>200</alertthreshold>
                    '   <alertresetthreshold>190</alertresetthreshold>
                    '   <alertlimit>60</alertlimit>
                    '   <alertemailname>myisp</alertemailname>
                    '    <alertid>6</alertid>
                    '</alert>
                    '<alert>
                    '    <alerttype>packetloss</alerttype>
                    '    <alertaction>visual</alertaction>
                    '   <alertthreshold>5</alertthreshold>
                    '   <alertresetthreshold>3</alertresetthreshold>
                    '    <alertid>7</alertid>
                    '</alert>
                    '<alert>
                    '    <alerttype>packetloss</alerttype>
                    '    <alertaction>sound</alertaction>
                    '   <alertthreshold>5</alertthreshold>
                    '   <alertresetthreshold>3</alertresetthreshold>
                    '   <alertlimit>120</alertlimit>
                    '    <alertid>8</alertid>
                    '</alert>
                    '-<alert> 
                    '    <alerttype>packetloss</alerttype> 
                    '    <alertaction>email</alertaction> 
                    '    <alertthreshold>10</alertthreshold> 
                    '    <alertresetthreshold>8</alertresetthreshold> 
                    '    <alertlimit>120</alertlimit> 
                    '    <alertemailname /> 
                    '    <alertid>9</alertid> 
                    ' </alert>

                    myXmlString = "<deviationexclude>false</deviationexclude>" + crlf
                    ' Each client gets nine alerts: offline, latency and packet loss, each with a
                    ' visual, sound and email action. Every old threshold node read here must
                    ' exist on each client. Otherwise SelectSingleNode returns Nothing, InnerText
                    ' throws, and the Catch at the end stops the rest of the upgrade.
                    myXmlString = myXmlString + "<alert>" + crlf
                    myXmlString = myXmlString + "<alerttype>offline</alerttype>" + crlf
                    myXmlString = myXmlString + "<alertaction>visual</alertaction>" + crlf
                    alertnode = nodeclient.SelectSingleNode("offlinealertsoundlimit")
                    myXmlString = myXmlString + "<alertthreshold>" + alertnode.InnerText + "</alertthreshold>" + crlf
                    myXmlString = myXmlString + "<alertid>" + Str(alertcnt) + "</alertid>" + crlf
                    alertcnt = alertcnt + 1
                    myXmlString = myXmlString + "</alert>" + crlf

                    myXmlString = myXmlString + "<alert>" + crlf
                    myXmlString = myXmlString + "<alerttype>offline</alerttype>" + crlf
                    myXmlString = myXmlString + "<alertaction>sound</alertaction>" + crlf
                    ' The visual offline entry reads this same node first and leaves it in place.
                    ' Only this sound entry removes it, so both alerts get the same threshold.
                    alertnode = nodeclient.SelectSingleNode("offlinealertsoundlimit")
                    myXmlString = myXmlString + "<alertthreshold>" + alertnode.InnerText + "</alertthreshold>" + crlf
                    alertnode.ParentNode.RemoveChild(alertnode)
                    myXmlString = myXmlString + "<alertid>" + Str(alertcnt) + "</alertid>" + crlf
                    alertcnt = alertcnt + 1
                    myXmlString = myXmlString + "</alert>" + crlf

                    myXmlString = myXmlString + "<alert>" + crlf
                    myXmlString = myXmlString + "<alerttype>offline</alerttype>" + crlf
                    myXmlString = myXmlString + "<alertaction>email</alertaction>" + crlf
                    alertnode = nodeclient.SelectSingleNode("offlinealertemaillimit")
                    myXmlString = myXmlString + "<alertthreshold>" + alertnode.InnerText + "</alertthreshold>" + crlf
                    alertnode.ParentNode.RemoveChild(alertnode)
                    ' Every email alert names the single mail configuration built above from the
                    ' old emailserver text.
                    myXmlString = myXmlString + "<alertemailname>" + emailnamevalue + "</alertemailname>" + crlf
                    myXmlString = myXmlString + "<alertid>" + Str(alertcnt) + "</alertid>" + crlf
                    alertcnt = alertcnt + 1
                    myXmlString = myXmlString + "</alert>" + crlf

                    myXmlString = myXmlString + "<alert>" + crlf
                    myXmlString = myXmlString + "<alerttype>latency</alerttype>" + crlf
                    myXmlString = myXmlString + "<alertaction>visual</alertaction>" + crlf
                    alertnode = nodeclient.SelectSingleNode("latencyalertsoundthreshold")
                    myXmlString = myXmlString + "<alertthreshold>" + alertnode.InnerText + "</alertthreshold>" + crlf
                    alertnode = nodeclient.SelectSingleNode("latencyalertsoundresetthreshold")
                    myXmlString = myXmlString + "<alertresetthreshold>" + alertnode.InnerText + "</alertresetthreshold>" + crlf
                    alertnode = nodeclient.SelectSingleNode("latencyalertsoundlimit")
                    ' The visual alert takes the sound threshold and reset threshold but always
                    ' gets a limit of 0. The old sound limit moves only to the sound alert below.
                    myXmlString = myXmlString + "<alertlimit>0</alertlimit>" + crlf
                    myXmlString = myXmlString + "<alertid>" + Str(alertcnt) + "</alertid>" + crlf
                    alertcnt = alertcnt + 1
                    myXmlString = myXmlString + "</alert>" + crlf

                    myXmlString = myXmlString + "<alert>" + crlf
                    myXmlString = myXmlString + "<alerttype>latency</alerttype>" + crlf
                    myXmlString = myXmlString + "<alertaction>sound</alertaction>" + crlf
                    ' The visual latency entry above reads these nodes without removing them. This
                    ' sound entry removes them, so the visual block must stay before the sound
                    ' block, or its lookups return Nothing and throw.
                    alertnode = nodeclient.SelectSingleNode("latencyalertsoundthreshold")
                    myXmlString = myXmlString + "<alertthreshold>" + alertnode.InnerText + "</alertthreshold>" + crlf
                    alertnode.ParentNode.RemoveChild(alertnode)
                    alertnode = nodeclient.SelectSingleNode("latencyalertsoundresetthreshold")
                    myXmlString = myXmlString + "<alertresetthreshold>" + alertnode.InnerText + "</alertresetthreshold>" + crlf
                    alertnode.ParentNode.RemoveChild(alertnode)
                    alertnode = nodeclient.SelectSingleNode("latencyalertsoundlimit")
                    myXmlString = myXmlString + "<alertlimit>" + alertnode.InnerText + "</alertlimit>" + crlf
                    alertnode.ParentNode.RemoveChild(alertnode)
                    myXmlString = myXmlString + "<alertid>" + Str(alertcnt) + "</alertid>" + crlf
                    alertcnt = alertcnt + 1
                    myXmlString = myXmlString + "</alert>" + crlf

                    myXmlString = myXmlString + "<alert>" + crlf
                    myXmlString = myXmlString + "<alerttype>latency</alerttype>" + crlf
                    myXmlString = myXmlString + "<alertaction>email</alertaction>" + crlf
                    alertnode = nodeclient.SelectSingleNode("latencyalertemailthreshold")
                    myXmlString = myXmlString + "<alertthreshold>" + alertnode.InnerText + "</alertthreshold>" + crlf
                    alertnode.ParentNode.RemoveChild(alertnode)
                    alertnode = nodeclient.SelectSingleNode("latencyalertemailresetthreshold")
                    myXmlString = myXmlString + "<alertresetthreshold>" + alertnode.InnerText + "</alertresetthreshold>" + crlf
                    alertnode.ParentNode.RemoveChild(alertnode)
                    alertnode = nodeclient.SelectSingleNode("latencyalertemaillimit")
                    myXmlString = myXmlString + "<alertlimit>" + alertnode.InnerText + "</alertlimit>" + crlf
                    alertnode.ParentNode.RemoveChild(alertnode)
                    myXmlString = myXmlString + "<alertemailname>" + emailnamevalue + "</alertemailname>" + crlf
                    myXmlString = myXmlString + "<alertid>" + Str(alertcnt) + "</alertid>" + crlf
                    alertcnt = alertcnt + 1
                    myXmlString = myXmlString + "</alert>" + crlf

                    myXmlString = myXmlString + "<alert>" + crlf
                    myXmlString = myXmlString + "<alerttype>packetloss</alerttype>" + crlf
                    myXmlString = myXmlString + "<alertaction>visual</alertaction>" + crlf
                    alertnode = nodeclient.SelectSingleNode("lossalertsoundthreshold")
                    myXmlString = myXmlString + "<alertthreshold>" + alertnode.InnerText + "</alertthreshold>" + crlf
                    alertnode = nodeclient.SelectSingleNode("lossalertsoundresetthreshold")
                    myXmlString = myXmlString + "<alertresetthreshold>" + alertnode.InnerText + "</alertresetthreshold>" + crlf
                    alertnode = nodeclient.SelectSingleNode("lossalertsoundlimit")
                    ' As with latency, the visual loss alert gets a fixed limit of 0.
                    myXmlString = myXmlString + "<alertlimit>0</alertlimit>" + crlf
                    myXmlString = myXmlString + "<alertid>" + Str(alertcnt) + "</alertid>" + crlf
                    alertcnt = alertcnt + 1
                    myXmlString = myXmlString + "</alert>" + crlf

                    myXmlString = myXmlString + "<alert>" + crlf
                    myXmlString = myXmlString + "<alerttype>packetloss</alerttype>" + crlf
                    myXmlString = myXmlString + "<alertaction>sound</alertaction>" + crlf
                    ' Same order rule as for latency: the visual loss entry reads these nodes, and
                    ' this sound entry removes them.
                    alertnode = nodeclient.SelectSingleNode("lossalertsoundthreshold")
                    myXmlString = myXmlString + "<alertthreshold>" + alertnode.InnerText + "</alertthreshold>" + crlf
                    alertnode.ParentNode.RemoveChild(alertnode)
                    alertnode = nodeclient.SelectSingleNode("lossalertsoundresetthreshold")
                    myXmlString = myXmlString + "<alertresetthreshold>" + alertnode.InnerText + "</alertresetthreshold>" + crlf
                    alertnode.ParentNode.RemoveChild(alertnode)
                    alertnode = nodeclient.SelectSingleNode("lossalertsoundlimit")
                    myXmlString = myXmlString + "<alertlimit>" + alertnode.InnerText + "</alertlimit>" + crlf
                    alertnode.ParentNode.RemoveChild(alertnode)
                    myXmlString = myXmlString + "<alertid>" + Str(alertcnt) + "</alertid>" + crlf
                    alertcnt = alertcnt + 1
                    myXmlString = myXmlString + "</alert>" + crlf

                    myXmlString = myXmlString + "<alert>" + crlf
                    myXmlString = myXmlString + "<alerttype>packetloss</alerttype>" + crlf
                    myXmlString = myXmlString + "<alertaction>email</alertaction>" + crlf
                    alertnode = nodeclient.SelectSingleNode("lossalertemailthreshold")
                    myXmlString = myXmlString + "<alertthreshold>" + alertnode.InnerText + "</alertthreshold>" + crlf
                    alertnode.ParentNode.RemoveChild(alertnode)
                    alertnode = nodeclient.SelectSingleNode("lossalertemailresetthreshold")
                    myXmlString = myXmlString + "<alertresetthreshold>" + alertnode.InnerText + "</alertresetthreshold>" + crlf
                    alertnode.ParentNode.RemoveChild(alertnode)
                    alertnode = nodeclient.SelectSingleNode("lossalertemaillimit")
                    myXmlString = myXmlString + "<alertlimit>" + alertnode.InnerText + "</alertlimit>" + crlf
                    alertnode.ParentNode.RemoveChild(alertnode)
                    myXmlString = myXmlString + "<alertemailname>" + emailnamevalue + "</alertemailname>" + crlf
                    myXmlString = myXmlString + "<alertid>" + Str(alertcnt) + "</alertid>" + crlf
                    alertcnt = alertcnt + 1
                    myXmlString = myXmlString + "</alert>" + crlf

                    myXmlFromString.InnerXml = myXmlString
                    nodeclient.AppendChild(myXmlFromString)

                Next

                ' The restructured clients are saved before machinesversion is set to 4.0.0 below.
                XMLDoc.Save(inputXMLFileName)

                UpdateXMLNode("/clients/machinesversion", "4.0.0")

            End If

            ' There is one flag per top-level setting or colour entry. Each starts False and is
            ' set when the scan below finds it.
            Dim deviationmodeset, minimizetotrayset, balloonalertsset, defaultgraphset, graphtypeset, graphlinethicknessset, graphlatencylimitsset, graphmachineavg,
                graphmachinemovingavg, graphdeviationavg, graphdeviationmovingavg, graphlineset, graphmachinaverageline, graphdeviationavgline,
                tableaddressset, tableipset, webmonitoruploadmethodset As Boolean


            Dim startminimizedset, startwithwindowsset, startasserviceset As Boolean

            Dim webmonitorgraphheightset, webmonitorgraphset, webtableaddressshortset,
                webtableipshortset, webtableavgshortset, webtableminshortset, webtablemaxshortset, webtablesentshortset, webtablerplyshortset, webtabledropshortset,
                webmonitorftpserverset, webmonitorftpportset, webmonitorftpusernameset, webmonitorftppasswordset, webmonitorftpfilepathset As Boolean
            webmonitorgraphheightset = False
            webmonitorgraphset = False
            deviationmodeset = False
            minimizetotrayset = False
            balloonalertsset = False
            defaultgraphset = False
            graphtypeset = False
            graphlinethicknessset = False
            graphlatencylimitsset = False
            graphmachineavg = False
            graphmachinemovingavg = False
            graphdeviationavg = False
            graphdeviationmovingavg = False
            graphlineset = False
            graphmachinaverageline = False
            graphdeviationavgline = False
            tableaddressset = False
            tableipset = False
            startminimizedset = False
            startwithwindowsset = False
            startasserviceset = False
            webmonitoruploadmethodset = False
            webmonitorftpserverset = False
            webmonitorftpportset = False
            webmonitorftpusernameset = False
            webmonitorftppasswordset = False
            webmonitorftpfilepathset = False

            webtableaddressshortset = False
            webtableipshortset = False
            webtableavgshortset = False
            webtableminshortset = False
            webtablemaxshortset = False
            webtablesentshortset = False
            webtablerplyshortset = False
            webtabledropshortset = False

            'check to see if config params are set
            Dim xmlsubdata As String = ""

            ' Create an instance of XmlReader and call Read method
            'to read the file.

            Using reader As XmlReader = XmlReader.Create(MachinesXMLpath)

                ' Only presence is recorded. Any element with the name, at any depth and including
                ' end tags, marks the setting as set, and its value is never checked.
                While (reader.Read())
                    Select Case reader.Name
                        Case "deviationmode"
                            deviationmodeset = True
                        Case "minimizetotray"
                            minimizetotrayset = True
                        Case "balloonalerts"
                            balloonalertsset = True
                        Case "webmonitorgraphheight"
                            webmonitorgraphheightset = True
                        Case "webmonitorgraph"
                            webmonitorgraphset = True
                        Case "defaultgraph"
                            defaultgraphset = True
                        Case "startminimized"
                            startminimizedset = True
                        Case "startwithwindows"
                            startwithwindowsset = True
                        Case "startasservice"
                            startasserviceset = True


                        Case "webmonitoruploadmethod"
                            webmonitoruploadmethodset = True
                        Case "webmonitorftpserver"
                            webmonitorftpserverset = True
                        Case "webmonitorftpport"
                            webmonitorftpportset = True
                        Case "webmonitorftpusername"
                            webmonitorftpusernameset = True
                        Case "webmonitorftppassword"
                            webmonitorftppasswordset = True
                        Case "webmonitorftpfilepath"
                            webmonitorftpfilepathset = True

                        Case "graphtype"
                            graphtypeset = True
                        Case "graphlinethickness"
                            graphlinethicknessset = True
                        Case "graphlatencylimits"
                            graphlatencylimitsset = True
                        Case "graphmachineaverage"
                            graphmachineavg = True
                        Case "graphmachinemovingaverage"
                            graphmachinemovingavg = True
                        Case "graphdeviationaverage"
                            graphdeviationavg = True
                        Case "graphdeviationmovingaverage"
                            graphdeviationmovingavg = True
                        Case "colorname"
                            ' Colour entries are recognised by their colorname text rather than by
                            ' element name, since every colour uses the same color element.
                            xmlsubdata = reader.ReadString()
                            If xmlsubdata = "graphline" Then
                                graphlineset = True
                            End If
                            If xmlsubdata = "graphmachineaverageline" Then
                                graphmachinaverageline = True
                            End If
                            If xmlsubdata = "graphdeviationaverageline" Then
                                graphdeviationavgline = True
                            End If
                        Case "tableaddress"
                            tableaddressset = True
                        Case "tableip"
                            tableipset = True
                        Case "webtableaddress"
                            webtableaddressshortset = True
                        Case "webtableip"
                            webtableipshortset = True
                        Case "webtableavg"
                            webtableavgshortset = True
                        Case "webtablemin"
                            webtableminshortset = True
                        Case "webtablemax"
                            webtablemaxshortset = True
                        Case "webtablesent"
                            webtablesentshortset = True
                        Case "webtablereply"
                            webtablerplyshortset = True
                        Case "webtablelost"
                            webtabledropshortset = True
                    End Select

                End While
            End Using

            ' Only missing settings are added. When none are missing, the fragment is empty and
            ' appending it changes nothing.
            myXmlString = ""
            'just update the node, leave other nodes intact


            If deviationmodeset = False Then
                myXmlString = myXmlString + "<deviationmode>false</deviationmode>" + crlf
            End If

            If minimizetotrayset = False Then
                myXmlString = myXmlString + "<minimizetotray>false</minimizetotray>" + crlf
            End If

            If balloonalertsset = False Then
                myXmlString = myXmlString + "<balloonalerts>false</balloonalerts>" + crlf
            End If

            If webmonitorgraphheightset = False Then
                myXmlString = myXmlString + "<webmonitorgraphheight>100</webmonitorgraphheight>" + crlf
            End If

            If webmonitorgraphset = False Then
                myXmlString = myXmlString + "<webmonitorgraph>false</webmonitorgraph>" + crlf
            End If

            If defaultgraphset = False Then
                ' The default graph names the heartbeat client that the oldest-format branch
                ' inserts.
                myXmlString = myXmlString + "<defaultgraph>Primary Heartbeat</defaultgraph>" + crlf
            End If

            If startminimizedset = False Then
                myXmlString = myXmlString + "<startminimized>false</startminimized>" + crlf
            End If

            If startwithwindowsset = False Then
                myXmlString = myXmlString + "<startwithwindows>false</startwithwindows>" + crlf
            End If

            If startasserviceset = False Then
                myXmlString = myXmlString + "<startasservice>false</startasservice>" + crlf
            End If

            If webmonitoruploadmethodset = False Then
                myXmlString = myXmlString + "<webmonitoruploadmethod>file</webmonitoruploadmethod>" + crlf
            End If

            If webmonitorftpserverset = False Then
                myXmlString = myXmlString + "<webmonitorftpserver>ftp.myftp.com</webmonitorftpserver>" + crlf
            End If

            If webmonitorftpportset = False Then
                myXmlString = myXmlString + "<webmonitorftpport>21</webmonitorftpport>" + crlf
            End If

            If webmonitorftpusernameset = False Then
                ' The FTP username and password defaults are passed through Encrypt, like the mail
                ' password above.
                myXmlString = myXmlString + ("<webmonitorftpusername>" & Encrypt("myusername") & "</webmonitorftpusername>" & crlf)
            End If

            If webmonitorftppasswordset = False Then
                myXmlString = myXmlString + ("<webmonitorftppassword>" & Encrypt("mypassword") & "</webmonitorftppassword>" & crlf)
            End If

            If webmonitorftpfilepathset = False Then
                myXmlString = myXmlString + "<webmonitorftpfilepath>myftpdirectory/ping.htm</webmonitorftpfilepath>" + crlf
            End If

            If graphtypeset = False Then
                myXmlString = myXmlString + "<graphtype>Bar</graphtype>" + crlf
            End If

            If graphlinethicknessset = False Then
                myXmlString = myXmlString + "<graphlinethickness>1</graphlinethickness>" + crlf
            End If

            If graphlineset = False Then
                myXmlString = myXmlString + "<color>" + crlf + "<colorname>graphline</colorname>" + crlf + "<colorred>255</colorred>" + crlf + "<colorgreen>255</colorgreen>" + crlf + "<colorblue>0</colorblue>" + crlf + "</color>" + crlf
            End If

            If graphlatencylimitsset = False Then
                myXmlString = myXmlString + "<graphlatencylimits>true</graphlatencylimits>" + crlf
            End If

            If graphmachineavg = False Then
                myXmlString = myXmlString + "<graphmachineaverage>false</graphmachineaverage>" + crlf
            End If

            If graphmachinemovingavg = False Then
                myXmlString = myXmlString + "<graphmachinemovingaverage>true</graphmachinemovingaverage>" + crlf
            End If

            If graphdeviationavg = False Then
                myXmlString = myXmlString + "<graphdeviationaverage>false</graphdeviationaverage>" + crlf
            End If

            If graphdeviationmovingavg = False Then
                myXmlString = myXmlString + "<graphdeviationmovingaverage>false</graphdeviationmovingaverage>" + crlf
            End If

            If graphmachinaverageline = False Then
                myXmlString = myXmlString + "<color>" + crlf + "<colorname>graphmachineaverageline</colorname>" + crlf + "<colorred>255</colorred>" + crlf + "<colorgreen>255</colorgreen>" + crlf + "<colorblue>255</colorblue>" + crlf + "</color>" + crlf
            End If
            If graphdeviationavgline = False Then
                myXmlString = myXmlString + "<color>" + crlf + "<colorname>graphdeviationaverageline</colorname>" + crlf + "<colorred>255</colorred>" + crlf + "<colorgreen>0</colorgreen>" + crlf + "<colorblue>255</colorblue>" + crlf + "</color>" + crlf
            End If
            If tableaddressset = False Then
                myXmlString = myXmlString + "<tableaddress>true</tableaddress>" + crlf
            End If
            If tableipset = False Then
                myXmlString = myXmlString + "<tableip>true</tableip>" + crlf
            End If
            If webtableaddressshortset = False Then
                myXmlString = myXmlString + "<webtableaddress>true</webtableaddress>" + crlf
            End If
            If webtableipshortset = False Then
                myXmlString = myXmlString + "<webtableip>true</webtableip>" + crlf
            End If
            If webtableavgshortset = False Then
                myXmlString = myXmlString + "<webtableavg>true</webtableavg>" + crlf
            End If
            If webtableminshortset = False Then
                myXmlString = myXmlString + "<webtablemin>true</webtablemin>" + crlf
            End If
            If webtablemaxshortset = False Then
                myXmlString = myXmlString + "<webtablemax>true</webtablemax>" + crlf
            End If
            If webtablesentshortset = False Then
                myXmlString = myXmlString + "<webtablesent>true</webtablesent>" + crlf
            End If
            If webtablerplyshortset = False Then
                myXmlString = myXmlString + "<webtablereply>true</webtablereply>" + crlf
            End If
            If webtabledropshortset = False Then
                myXmlString = myXmlString + "<webtablelost>true</webtablelost>" + crlf
            End If

            ' The document is reloaded from the file so the defaults are appended to what was
            ' saved, not to the document still held from the earlier stages.
            XMLDoc.Load(inputXMLFileName)
            myXmlFromString = XMLDoc.CreateDocumentFragment()
            myXmlFromString.InnerXml = myXmlString
            root = XMLDoc.DocumentElement 'append before closing
            root.AppendChild(myXmlFromString)
            XMLDoc.Save(MachinesXMLpath)

            CheckAndAppendXML(MachinesXMLpath, "/clients", "/autoupdate", "<autoupdate>true</autoupdate>")

            'just in case the check for version fails and user update to newer executable, then the last line of this routine will be skipped
            'and the version will not be written to the XML file
            UpdateXMLNode("/clients/machinesversion", LLProductVersion)

        Catch ex As Exception
            ' Any exception ends the upgrade here, and saves already made stay on disk. If it
            ' happens before the version stamps, the next run starts again from the old version.
            OutputErr("UpgradeXML caught : " + Err.GetException().Message)
        End Try

    End Sub

End Class

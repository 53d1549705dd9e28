<%@ Page Language="VB" MasterPageFile="~/CSSD/CSSDMaster.master" AutoEventWireup="false"
    CodeFile="CSSDHome.aspx.vb" Inherits="CSSD_CSSDHome" EnableSessionState="True" %>

<asp:Content ID="Content1" ContentPlaceHolderID="head" runat="Server">
    <style type="text/css">
        #menu li {
            float: none;
            display: inline;
            width: 30%;
            background-color: white;
        }

        ul {
            padding: 0;
            margin: 0;
        }

        .tabs {
            overflow: hidden;
        }

        .pagination {
            border: 2px solid blue;
            padding: 3px 6px 2px 6px;
            text-decoration: none;
            color: blue;
            font-size: 14px;
        }

         .current {
             border: 2px solid #929e3b;
            padding: 3px 6px 2px 2px;
            background: #929e3b;
            color: #fff;
            text-decoration: none;
        }

         #menu li {
            float: left;
            display: inline;
        }


         #menu a {
            padding: 0px 10px;
            display: block;
            float: right;
            width: 30%;
            text-align: center;
            text-decoration: none;
            text-shadow: 0 -1px rgba(0, 0, 0, 0.3);
            font-size: 14px;
            height: 30px;
            line-height: 29px;
            border: solid 2px white;
            background-color: white;
            color: #9F9F9F;
        }


         .orgLink {
            color: black !important;
        }

        .Notificationcount {
            min-width: 16px;
            height: 16px;
            margin: 0;
            background: red;
            position: absolute;
            margin: -23px 2px 0px;
            border-radius: 50%;
            z-index: 1000;
            color: White;
            line-height: 16px;
            text-align: center;
        }


         #side_nav a {
            position: relative;
            display: block;
            color: black;
            font-family: calibri;
            text-shadow: 0 1px 1px rgba(0,0,0,0.3);
            text-decoration: none;
            text-align: left;
            vertical-align: top;
        }

        .btnSplit {
            font-family: calibri;
            font-weight: bold;
        }

        /*Tabs implementation for the screens*/

        .tabs ul {
            margin: 0;
            padding: 0;
            text-align: right;
        }

        .tabs ul li {
            list-style: none;
            margin: 0;
            padding: 0;
            float: left;
            display: inline;
            width: 30%;
            background-color: white;
        }

        .tabs ul li {
            font-family: calibri;
            text-shadow: 0 1px 1px rgba(0,0,0,0.3);
            text-decoration: none;
            text-align: center;
            padding: 8px 12px;
            border: solid 0px white;
            background-color: white;
        }

            .tabs ul li.first {
                padding-left: 0;
            }

            .tabs ul li.active {
                background: linear-gradient(to bottom, #65abc6 0%,#1a99e6 100%);
                color: #fff;
            }

            .tabs ul li a, .tabs ul li a.active {
                border: medium;
            }

            .tabs ul li.last {
                border-right: solid 2px white;
            }
             .imagemer {
            margin-left: 5px;
            margin-top: 2px;
            font-size: 15px;
            float: left;
        }
    </style>
    <script type="text/javascript">
        function __doPostBack(eventTarget, eventArgument) {
            if (!theForm.onsubmit || (theForm.onsubmit() != false)) {
                theForm.__EVENTTARGET.value = eventTarget;
                theForm.__EVENTARGUMENT.value = eventArgument;
                theForm.submit();
            }
        }
    </script>

    <script src="../Standards/Scripts/jquery-1.10.2.min.js"></script>
</asp:Content>
<asp:Content ID="Content2" ContentPlaceHolderID="ContentPlaceHolder1" runat="Server">

    <input type="hidden" id="txtSelectedDate" value='<%= Date.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) %>' />
        <input type="hidden" id="txtSelectedDate" runat="server" value="" />
        <input type="hidden" id="txtScreenView" value="DAY" />
        <div id="DoctorsListDiv" style="">
        <asp:UpdatePanel ID="UpdatePanel1" runat="server">
                    <ContentTemplate>
 <input type="checkbox" id="chkSelectAllMachines" runat="server"
                        style="color: rgb(2, 162, 252);
                        vertical-align: Middle; margin-left: 10px" class="selallclass" />                       
                        <asp:DataGrid ID="grdMachines" CssClass="grdDetails dataTable" runat="server" AutoGenerateColumns="False"
                            Style="margin-top: 10px; border-collapse: collapse; rules: none; width: 100%;
                            outline: none" TabIndex="1" AlternatingItemStyle-CssClass="grdAltItemStyle DocRow" ItemStyle-CssClass="DocRow"
                            HeaderStyle-CssClass="grdHeader" BorderStyle="None" CellSpacing="2">
                            <Columns>
                                 <asp:BoundColumn DataField="EQ_CODE" Visible="false">
                                </asp:BoundColumn>

                                 <asp:TemplateColumn HeaderStyle-Width="12px" ItemStyle-HorizontalAlign="Right">
                                    <ItemTemplate>
                                        <input type="checkbox" id="chkMachine" runat="server" class="chkMachine Selectable"/>
                                        <input type="hidden" id="txtMachineCode" runat="server" value='<%# Convert.ToString(Eval("EQ_CODE"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                                    </ItemTemplate>
                                </asp:TemplateColumn>

                                <asp:BoundColumn DataField="EQ_NAME" ItemStyle-CssClass="DocName" HeaderText="Machine" 
                                     HeaderStyle-HorizontalAlign="Left"
                                ItemStyle-HorizontalAlign="Left"></asp:BoundColumn>
                                
                            </Columns>
                           
                        </asp:DataGrid>
                    </div>
                </div>
            </ContentTemplate>
                </asp:UpdatePanel>
    </div>
                <div>
                    <h1 class="TimeStyle"><%= Date.Now.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) %></h1>
                    <h1 id="DateDispDiv" class="TimeStyle">
                        <%= Date.Today.ToString("ddd, dd MMM yyyy", System.Globalization.CultureInfo.InvariantCulture) %></h1>
                </div>
    <div id="AppointmentDiv1" style="display: none">
        <iframe id="AppointmentDiv" style="width: 700px; height: 600px; border: 0px; display: none">
        </iframe>
    </div>
</asp:Content>

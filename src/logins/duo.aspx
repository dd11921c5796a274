<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="duo.aspx.vb" Inherits="logins_duo" ViewStateEncryptionMode="Always" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>

<!DOCTYPE html>

<html xmlns="http://www.w3.org/1999/xhtml">
<head id="Head1" runat="server">
    <link rel="shortcut icon" type="image/x-icon" href="~/images/favicon.ico" />
    <link href="~/App_Themes/stylesheet-8000.css" rel="stylesheet" type="text/css" />
<script type="text/javascript" src="/App_JScript/jquery-1.9.1.min.js"></script>
<script type="text/javascript" src="/App_JScript/cs_library-8000.min.js"></script>
    <title></title>
    <asp:Literal ID="litHead" runat="server" />

    <script type="text/javascript">

        function UseThisDevice(val, type) {

            var deviceUseBtn = document.getElementById('<%= btnUseDevice.ClientID %>');

            var hiddenField = "";
            if (type == 'sms') {
                hiddenField = document.getElementById('<%= hfDeviceIdSms.ClientID %>');
            }
            else if (type == 'phone') {
                hiddenField = document.getElementById('<%= hfDeviceIdPhone.ClientID %>');
            }
            else {
                hiddenField = document.getElementById('<%= hfDeviceIdPush.ClientID %>');
            }

            hiddenField.value = val;

            deviceUseBtn.click();
        }
    </script>

    <telerik:RadCodeBlock ID="RadCodeBlock1" runat="server">
        <script type="text/javascript">

            function SendPushButton2_Click() {

                window.location.href = document.getElementById('SendPushButton2').href;
            }
        </script>

    </telerik:RadCodeBlock>
</head>
<body class="BaseColor">
    <form id="form1" runat="server">
        <telerik:RadScriptManager ID="RadScriptManager1" runat="server" AsyncPostBackTimeout="3600"></telerik:RadScriptManager>
        <asp:Timer ID="Timer1" runat="server" Interval="1000" Enabled="false" />
        <asp:Timer ID="Timer2" runat="server" Interval="5000" Enabled="false" />
        <asp:Timer ID="Timer3" runat="server" Interval="5000" Enabled="false" />
        <telerik:RadAjaxManager ID="RadAjaxManager1" runat="server" AsyncPostBackTimeout="3600">
            <AjaxSettings>
                <telerik:AjaxSetting AjaxControlID="Timer1">
                    <UpdatedControls>
                        <telerik:AjaxUpdatedControl ControlID="txid"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="StatusLabel"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="SendPushButton" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="SendSMSButton" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="SendPhoneCall" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="Username" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="DeviceName" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="devicesList" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="txtPassCode" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="btnLoginAfterPasscode" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                    </UpdatedControls>
                </telerik:AjaxSetting>
                <telerik:AjaxSetting AjaxControlID="Timer2">
                    <UpdatedControls>
                        <telerik:AjaxUpdatedControl ControlID="txid"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="StatusLabel"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="SendPushButton" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="SendSMSButton" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="SendPhoneCall" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="Username" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="DeviceName" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="devicesList" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="txtPassCode" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="btnLoginAfterPasscode" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                    </UpdatedControls>
                </telerik:AjaxSetting>
                <telerik:AjaxSetting AjaxControlID="Timer3">
                    <UpdatedControls>
                        <telerik:AjaxUpdatedControl ControlID="txid"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="StatusLabel"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="SendPushButton" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="SendSMSButton" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="SendPhoneCall" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="Username" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="DeviceName" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="devicesList" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="txtPassCode" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="btnLoginAfterPasscode" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                    </UpdatedControls>
                </telerik:AjaxSetting>


                <telerik:AjaxSetting AjaxControlID="SendPushButton">
                    <UpdatedControls>
                        <telerik:AjaxUpdatedControl ControlID="txid"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="StatusLabel"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="SendPushButton" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="SendSMSButton" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="SendPhoneCall" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="Username" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="DeviceName" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="devicesList" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="txtPassCode" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="btnLoginAfterPasscode" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                    </UpdatedControls>
                </telerik:AjaxSetting>
                <telerik:AjaxSetting AjaxControlID="SendSMSButton">
                    <UpdatedControls>
                        <telerik:AjaxUpdatedControl ControlID="txid"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="StatusLabel"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="SendPushButton" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="SendSMSButton" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="SendPhoneCall" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="Username" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="DeviceName" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="devicesList" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="txtPassCode" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="btnLoginAfterPasscode" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                    </UpdatedControls>
                </telerik:AjaxSetting>
                <telerik:AjaxSetting AjaxControlID="SendPhoneCall">
                    <UpdatedControls>
                        <telerik:AjaxUpdatedControl ControlID="txid"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="StatusLabel"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="SendPushButton" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="SendSMSButton" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="SendPhoneCall" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="Username" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="DeviceName" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="devicesList" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="txtPassCode" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="btnLoginAfterPasscode" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                    </UpdatedControls>
                </telerik:AjaxSetting>


                <telerik:AjaxSetting AjaxControlID="btnUseDevice">
                    <UpdatedControls>
                        <telerik:AjaxUpdatedControl ControlID="txid"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="StatusLabel"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="SendPushButton" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="SendSMSButton" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="SendPhoneCall" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="Username" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="DeviceName" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="devicesList" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="txtPassCode" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                        <telerik:AjaxUpdatedControl ControlID="btnLoginAfterPasscode" UpdatePanelRenderMode="Inline"></telerik:AjaxUpdatedControl>
                    </UpdatedControls>
                </telerik:AjaxSetting>

            </AjaxSettings>
        </telerik:RadAjaxManager>
        <div id="centered">
            <table cellspacing="0" cellpadding="0" style="width: 100%; background-color: white; border-style: none;">
                <tr>
                    <td style="vertical-align: top;">
                        <table cellspacing="0" cellpadding="0" style="width: 100%;">
                            <tr>
                                <td class="BaseColor" style="vertical-align: top; height: 30px !important; color: white; font-size: 14px; padding-top: 4px; padding-left: 8px;">
                                    <asp:Label ID="DialogTitleLabel" runat="server" />
                                </td>
                            </tr>
                        </table>
                        <div style="float: left; padding: 10px 15px 10px 15px;">
                            <table cellspacing="0" cellpadding="0" style="width: 100%;">
                                 <tr>
                                <td class="titleHeader">
                                    <div style="float: right;" class="title2">
                                    <img id="Logo" src="/images/logos/dialog_logo.png" alt="" border="0" runat="server" /><br />
                                    Duo Authentication</div>
                                </td>
                            </tr>
                                <tr>
                                    <td style="height: 15px; vertical-align: top;">
                                        <div class="titleUnderline" style="width: 100%; margin-top: 20px;"><strong>Login</strong></div>
                                        <div style="text-align: left; padding-top: 5px; padding-left: 0;">
                                            <asp:Label ID="LoginLabel" Height="15px" Visible="true" Text="" runat="server" />
                                            <br /><br />

                                            <table style="padding-left: 3px;">
                                                <tr>
                                                    <td style="width: 120px; height: 28px;">Duo Username</td>
                                                    <td>

                                                        <asp:TextBox ID="Username" Width="372px" TextMode="SingleLine" runat="server" /></td>
                                                </tr>
                                                <tr>
                                                    <td style="width: 120px; height: 28px;">Passcode</td>
                                                    <td>
                                                        <asp:TextBox ID="txtPassCode" Width="372px" TextMode="SingleLine" runat="server" />
                                                    </td>
                                                </tr>
                                                <tr>

                                                    <td style="width: 100px; height: 28px; padding: 5px 0 0px 0; vertical-align: top;"></td>
                                                    <td style="vertical-align: top; padding: 5px 0 0px 0;">
                                                        <asp:LinkButton ID="btnLoginAfterPasscode" CssClass="stLink2" runat="server" Text="Passcode Login" />&nbsp;
                                                        <asp:LinkButton ID="SendPushButton" CssClass="stLink2" runat="server" Text="Send Push" />&nbsp;
                                                        <asp:LinkButton ID="SendSMSButton" CssClass="stLink2" runat="server" Text="Send SMS" />&nbsp;
                                                        <asp:LinkButton ID="SendPhoneCall" CssClass="stLink2" runat="server" Text="Call Phone" />
                                                    </td>
                                                </tr>
                                                <tr>
                                                    <td colspan="2">
                                                        <div id="devicesList" runat="server" style="padding-left: 20px;">
                                                        </div>
                                                    </td>
                                                </tr>                                                
                                            </table>
                                            <br />
                                        </div>
                                    </td>
                                </tr>
                               </table>
                            <div style="text-align: center;">
                                <asp:Label ID="StatusLabel" Height="15px" Visible="true" Text="" runat="server">Status: Awaiting Login</asp:Label>
                            </div>
                        </div>
                    </td>
                </tr>
            </table>
        </div>

        <!-- Hidden Fields -->
        <asp:TextBox ID="DuoIntegrationKey" runat="server" Visible="false" Style="display: none;"></asp:TextBox>
        <asp:TextBox ID="DuoSecretKey" runat="server" Visible="false" Style="display: none;"></asp:TextBox>
        <asp:TextBox ID="DuoAPIHostName" runat="server" Visible="false" Style="display: none;"></asp:TextBox>
        <asp:TextBox ID="txid" runat="server" Style="display: none;"></asp:TextBox>
        <asp:LinkButton ID="SendPushButton2" CssClass="stLink2" Text="Send Push" runat="server" Style="display: none;" />
        <asp:Button ID="btnUseDevice" CssClass="stLink2" Text="Send" runat="server" Style="display: none;" />
        <asp:HiddenField ID="hfDeviceIdSms" runat="server" />
        <asp:HiddenField ID="hfDeviceIdPhone" runat="server" />
        <asp:HiddenField ID="hfDeviceIdPush" runat="server" />
    </form>
</body>
</html>

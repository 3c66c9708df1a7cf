<%@ Page AutoEventWireup="false" Inherits="aspnetFormEmail._Default" EnableEventValidation="false" %>
<%@ Register Assembly="MSCaptcha" Namespace="MSCaptcha" TagPrefix="cc1" %>
<!DOCTYPE html>
<html>
<head><title>Merchant Services Inquiry</title></head>
<body>
<form id="form1" runat="server">
<p><asp:HyperLink ID="HyperLink1" runat="server" NavigateUrl="~/Default.aspx">Home</asp:HyperLink>
 <asp:HyperLink ID="HyperLink2" runat="server" NavigateUrl="~/About.aspx">About</asp:HyperLink></p>
<asp:ValidationSummary ID="FormInputErrors" runat="server" />
<p><asp:Label ID="LblContact" runat="server" AssociatedControlID="Contact_Name">Contact name</asp:Label>
 <asp:TextBox ID="Contact_Name" runat="server" />
 <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="Contact_Name" ErrorMessage="Contact name is required">*</asp:RequiredFieldValidator></p>
<p><asp:Label ID="lblBusiness" runat="server" AssociatedControlID="Business_Name">Business name</asp:Label>
 <asp:TextBox ID="Business_Name" runat="server" />
 <asp:RequiredFieldValidator ID="RequiredFieldValidator4" runat="server" ControlToValidate="Business_Name" ErrorMessage="Business name is required">*</asp:RequiredFieldValidator></p>
<p><asp:Label ID="lblPhone" runat="server" AssociatedControlID="Phone_Number">Phone number</asp:Label>
 <asp:TextBox ID="Phone_Number" runat="server" />
 <asp:RequiredFieldValidator ID="RequiredFieldValidator2" runat="server" ControlToValidate="Phone_Number" ErrorMessage="Phone number is required">*</asp:RequiredFieldValidator></p>
<p><asp:Label ID="LblEmail" runat="server" AssociatedControlID="Email_Address">Email address</asp:Label>
 <asp:TextBox ID="Email_Address" runat="server" />
 <asp:RegularExpressionValidator ID="EmailValid" runat="server" ControlToValidate="Email_Address" ValidationExpression="[^@\s]+@[^@\s]+" ErrorMessage="Email address is not valid">*</asp:RegularExpressionValidator>
 <asp:RequiredFieldValidator ID="RequiredFieldValidator3" runat="server" ControlToValidate="Email_Address" ErrorMessage="Email address is required">*</asp:RequiredFieldValidator></p>
<p><asp:Label ID="lblAcceptCC" runat="server">Do you accept credit cards?</asp:Label>
 <asp:RadioButton ID="Do_you_accept_credit_cards_Yes" runat="server" GroupName="Do_you_accept_credit_cards" Text="Yes" />
 <asp:RadioButton ID="Do_you_accept_credit_cards_No" runat="server" GroupName="Do_you_accept_credit_cards" Text="No" /></p>
<p><asp:Label ID="lblAcceptCC0" runat="server">Do you need processing equipment?</asp:Label>
 <asp:RadioButton ID="Needs_processing_equipment_Yes" runat="server" GroupName="Needs_processing_equipment" Text="Yes" />
 <asp:RadioButton ID="Needs_processing_equipment_No" runat="server" GroupName="Needs_processing_equipment" Text="No" />
 <asp:RadioButton ID="Needs_processing_equipment_NotSure" runat="server" GroupName="Needs_processing_equipment" Text="Not sure" /></p>
<p><asp:Label ID="lblProcessing" runat="server" AssociatedControlID="Charge_Method">How will you charge?</asp:Label>
 <asp:ListBox ID="Charge_Method" runat="server" SelectionMode="Multiple">
  <asp:ListItem>In person</asp:ListItem><asp:ListItem>By phone</asp:ListItem><asp:ListItem>Online</asp:ListItem>
 </asp:ListBox></p>
<p><asp:Label ID="lblState" runat="server" AssociatedControlID="Business_State">Business state</asp:Label>
 <asp:DropDownList ID="Business_State" runat="server">
  <asp:ListItem></asp:ListItem><asp:ListItem>California</asp:ListItem><asp:ListItem>New York</asp:ListItem><asp:ListItem>Texas</asp:ListItem>
 </asp:DropDownList>
 <asp:RequiredFieldValidator ID="RequiredFieldValidator5" runat="server" ControlToValidate="Business_State" ErrorMessage="Business state is required">*</asp:RequiredFieldValidator></p>
<p><asp:Label ID="lblProducts" runat="server" AssociatedControlID="Product_or_services">Products or services</asp:Label>
 <asp:TextBox ID="Product_or_services" runat="server" />
 <asp:RequiredFieldValidator ID="RequiredFieldValidator6" runat="server" ControlToValidate="Product_or_services" ErrorMessage="Products or services are required">*</asp:RequiredFieldValidator></p>
<p><asp:Label ID="lblComments" runat="server" AssociatedControlID="Comments">Comments</asp:Label>
 <asp:TextBox ID="Comments" runat="server" TextMode="MultiLine" /></p>
<p><asp:Label ID="lblComments1" runat="server">Send me a copy</asp:Label>
 <asp:RadioButton ID="Confirm_Email" runat="server" GroupName="ConfirmEmail" Text="Yes" />
 <asp:RadioButton ID="Confirm_Email_No" runat="server" GroupName="ConfirmEmail" Text="No" /></p>
<p><cc1:CaptchaControl ID="ccValidate" runat="server" />
 <asp:Label ID="lblComments0" runat="server" AssociatedControlID="CaptchaText">Type the code</asp:Label>
 <asp:TextBox ID="CaptchaText" runat="server" AutoPostBack="True" />
 <asp:RequiredFieldValidator ID="CaptchValidator" runat="server" ControlToValidate="CaptchaText" ErrorMessage="Type the code">*</asp:RequiredFieldValidator>
 <asp:Label ID="MyResult" runat="server" /></p>
<asp:HiddenField ID="Email_Subject" runat="server" Value="<%$ AppSettings:EmailSubject %>" />
<asp:ImageButton ID="ImageButton1" runat="server" ImageUrl="~/submit.gif" AlternateText="Submit" Width="120" Height="30" />
</form>
</body>
</html>

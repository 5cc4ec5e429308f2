<%@ Page AutoEventWireup="false" Inherits="TV_TVPrint" %>
<!DOCTYPE html>
<html>
<head>
    <title>Print</title>
    <script type="text/javascript">
        function ShowError(title, message) { document.getElementById('spTitle').textContent = title + ': ' + message; }
    </script>
</head>
<body>
    <form id="frmPrintPreview" runat="server">
        <div id="DivTitle" runat="server">
            <span id="spTitle" runat="server"></span>
            <div id="DivRightCloseButton" runat="server">
                <img id="imgbtnclose" runat="server" alt="Close" onclick="window.parent.$('#CallingPageDiv').dialog('close');" />
            </div>
        </div>
        <div id="PrintAreaDiv" runat="server"></div>
    </form>
</body>
</html>

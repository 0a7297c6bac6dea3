<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="CollectionBatchInput.aspx.vb" Inherits="PledgeAndCollection.CollectionBatchInput" %>
<!DOCTYPE html>
<html>
<head>
  <title>Batch Collection Input</title>
  <script type="text/javascript">
    function ajaxError(msg) { document.getElementById('lblMsg').innerHTML = msg; }
    function showValue(v) {
      var m = /^(\d{4})-(\d\d)-(\d\d)T/.exec(v || '');
      return m ? (+m[3]) + ' ' + 'Jan Feb Mar Apr May Jun Jul Aug Sep Oct Nov Dec'.split(' ')[m[2] - 1] + ' ' + m[1] : (v == null ? '' : v);
    }
    // A cell that is left changed is saved through the handler; the row then shows what the database holds.
    document.addEventListener('change', function (e) {
      var col = e.target.getAttribute('data-col');
      if (col == null || typeof dbCols == 'undefined') return;
      var cells = e.target.parentNode.parentNode.getElementsByTagName('input');
      var x = new XMLHttpRequest();
      x.open('GET', 'CollectionBatchInput.ashx?FN=' + encodeURIComponent(dbCols[col]) + '&FD=' + encodeURIComponent(e.target.value) +
             '&RowID=' + encodeURIComponent(cells[dbCols.indexOf(dbKeys[0])].value));
      x.onload = function () {
        var d = JSON.parse(x.responseText).d;
        if (x.status != 200) { ajaxError(d.RetMsg); return; }
        var row = d.RetData.Tbl.Rows[0];
        for (var i = 0; i < dbCols.length; i++)
          for (var k in row) if (k.toLowerCase() == dbCols[i].toLowerCase()) cells[i].value = showValue(row[k]);
      };
      x.send();
    });
  </script>
</head>
<body>
  <ic:SkinResource ID="sr1" runat="server" />
  <form id="form1" runat="server">
    <ajax:ToolkitScriptManager ID="ToolkitScriptManager1" runat="server" />
    <h3><asp:Label ID="lblTitle" runat="server" Text="Batch Collection Input" /></h3>
    <p><ic:ConfirmationButton ID="btnSubmit" runat="server" Text="Submit" ConfirmMessage="Turn every complete row into a collection?" />
       <asp:Label ID="lblMsg" runat="server" ForeColor="Blue" /></p>
    <fp:FpSpread ID="fpsItemDetails" runat="server" />
    <input type="hidden" id="hRefresh" runat="server" />
  </form>
</body>
</html>

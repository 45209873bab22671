<?xml version="1.0" encoding="utf-8"?>
<!-- viewaddrbook.aspx: the address book window (plainest form); its entries come from ajax.aspx useraddressbooklist. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8"/>
  <xsl:template match="/root">
    <html>
      <head><title>Address book</title></head>
      <body>
        <h1>Address book of <xsl:value-of select="RealName"/></h1>
        <ul id="addressbook" data-source="ajax.aspx?transaction=useraddressbooklist&amp;Arg01={Owner}&amp;csrftoken={CsrfToken}"></ul>
        <script type="text/javascript">
          var list = document.getElementById('addressbook');
          var req = new XMLHttpRequest();
          req.onload = function () {
            var entries = JSON.parse(req.responseText) || [];
            for (var i = 0; i &lt; entries.length; i++) {
              var li = document.createElement('li');
              li.textContent = entries[i].fullname + ' &lt;' + entries[i].email + '&gt;';
              list.appendChild(li);
            }
          };
          req.open('GET', list.getAttribute('data-source'));
          req.send();
        </script>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>

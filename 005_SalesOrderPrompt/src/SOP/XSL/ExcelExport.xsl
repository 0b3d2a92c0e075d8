<?xml version="1.0" encoding="utf-8"?>
<!-- The SpreadsheetML order to plain XML: an element for each named cell, holding the cell's data. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform" xmlns:ss="urn:schemas-microsoft-com:office:spreadsheet">
  <xsl:template match="/">
    <order>
      <xsl:for-each select="//ss:Cell[ss:NamedCell]">
        <xsl:element name="{ss:NamedCell/@ss:Name}">
          <xsl:value-of select="ss:Data" />
        </xsl:element>
      </xsl:for-each>
    </order>
  </xsl:template>
</xsl:stylesheet>

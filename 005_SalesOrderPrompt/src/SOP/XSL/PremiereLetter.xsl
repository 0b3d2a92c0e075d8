<?xml version="1.0" encoding="utf-8"?>
<!-- The premiere letter: the proposal letter with its own opening. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:import href="ProposalLetter.xsl" />
  <xsl:template name="opening">
    <p>As one of our premiere customers, you receive our best terms on this order:</p>
  </xsl:template>
</xsl:stylesheet>

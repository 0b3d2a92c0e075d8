<?xml version="1.0" encoding="utf-8"?>
<!-- The personal letter: the proposal letter with its own opening. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:import href="ProposalLetter.xsl" />
  <xsl:template name="opening">
    <p>It was a pleasure to speak with you. As we discussed, here is your order:</p>
  </xsl:template>
</xsl:stylesheet>

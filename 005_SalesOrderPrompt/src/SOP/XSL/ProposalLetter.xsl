<?xml version="1.0" encoding="utf-8"?>
<!-- The letter to the customer's contact, naming the order's values and signed by the sales agent.
     PersonalLetter.xsl and PremiereLetter.xsl import it and give their own opening. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:template match="/*">
    <html>
      <body>
        <p>
          <xsl:value-of select="customer/contactName" /><br />
          <xsl:value-of select="customer/title" /><br />
          <xsl:value-of select="customer/companyName" /><br />
          <xsl:value-of select="customer/streetAddress" /><br />
          <xsl:value-of select="concat(customer/city, ', ', customer/region, ' ', customer/postalcode)" />
        </p>
        <p>Dear <xsl:value-of select="customer/contactName" />,</p>
        <xsl:call-template name="opening" />
        <ul>
          <xsl:for-each select="*[not(self::customer or self::salesAgent)]">
            <li><xsl:value-of select="concat(local-name(), ': ', .)" /></li>
          </xsl:for-each>
        </ul>
        <p>Sincerely,<br /><xsl:value-of select="salesAgent/name" /><br /><xsl:value-of select="salesAgent/title" /></p>
      </body>
    </html>
  </xsl:template>
  <xsl:template name="opening">
    <p>Thank you for your interest. We are pleased to propose the following order:</p>
  </xsl:template>
</xsl:stylesheet>

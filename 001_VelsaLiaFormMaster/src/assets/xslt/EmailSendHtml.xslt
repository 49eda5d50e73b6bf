<?xml version="1.0" encoding="utf-8"?>
<!-- The notification email's HTML: the form's name, the date and a table of each field's question and answers. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" omit-xml-declaration="yes" />
  <xsl:template match="/FormResults">
    <h3><xsl:value-of select="FormName" /></h3>
    <p><xsl:value-of select="@Date" /></p>
    <table>
      <xsl:for-each select="Pages/Page/Field">
        <tr>
          <td><xsl:value-of select="translate(Question, '_', ' ')" /></td>
          <td><xsl:for-each select="Answers/Answer"><xsl:if test="position() > 1">, </xsl:if><xsl:value-of select="." /></xsl:for-each></td>
        </tr>
      </xsl:for-each>
    </table>
  </xsl:template>
</xsl:stylesheet>

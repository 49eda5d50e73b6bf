<?xml version="1.0" encoding="utf-8"?>
<!-- The notification email's text: the form's name, the date and each field's question and answers. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text" />
  <xsl:template match="/FormResults">
    <xsl:value-of select="FormName" /><xsl:text>&#13;&#10;</xsl:text>
    <xsl:value-of select="@Date" /><xsl:text>&#13;&#10;&#13;&#10;</xsl:text>
    <xsl:for-each select="Pages/Page/Field">
      <xsl:value-of select="translate(Question, '_', ' ')" />: <xsl:for-each select="Answers/Answer"><xsl:if test="position() > 1">, </xsl:if><xsl:value-of select="." /></xsl:for-each><xsl:text>&#13;&#10;</xsl:text>
    </xsl:for-each>
  </xsl:template>
</xsl:stylesheet>

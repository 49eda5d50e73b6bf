<?xml version="1.0" encoding="utf-8"?>
<!-- Lists the form's fields that have an auto-response token, as [Token] and the field's name. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" omit-xml-declaration="yes" />
  <xsl:template match="/">
    <table class="Normal">
      <xsl:for-each select="Form/Controls/Control[@ARToken != '']">
        <tr>
          <td>[<xsl:value-of select="@ARToken" />]</td>
          <td><xsl:value-of select="@FieldName" /></td>
        </tr>
      </xsl:for-each>
    </table>
  </xsl:template>
</xsl:stylesheet>

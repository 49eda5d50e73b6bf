<?xml version="1.0" encoding="utf-8"?>
<!-- Copies a form page, with its controls in reading order (row, then column). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:template match="@*|node()">
    <xsl:copy><xsl:apply-templates select="@*|node()" /></xsl:copy>
  </xsl:template>
  <xsl:template match="/Form/Controls">
    <xsl:copy>
      <xsl:apply-templates select="@*" />
      <xsl:apply-templates select="Control">
        <xsl:sort select="@TableRow" data-type="number" />
        <xsl:sort select="@TableCol" data-type="number" />
      </xsl:apply-templates>
    </xsl:copy>
  </xsl:template>
</xsl:stylesheet>

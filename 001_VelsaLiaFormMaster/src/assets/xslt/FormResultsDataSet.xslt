<?xml version="1.0" encoding="utf-8"?>
<!-- Report/Post (FormDataID, FormData/FormResults) to one DataSet row per post: FormDataID, Submit_Date, Submitted_By, one column a field. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" omit-xml-declaration="yes" />
  <xsl:template match="/">
    <NewDataSet>
      <xsl:for-each select="//*[local-name()='Post']">
        <xsl:variable name="r" select="*[local-name()='FormData']/*[local-name()='FormResults']" />
        <Table>
          <FormDataID><xsl:value-of select="*[local-name()='FormDataID']" /></FormDataID>
          <Submit_Date><xsl:value-of select="$r/@Date" /></Submit_Date>
          <xsl:for-each select="$r/*[local-name()='Submitted_By']">
            <Submitted_By><xsl:value-of select="." /></Submitted_By>
          </xsl:for-each>
          <xsl:variable name="fields" select="$r/*[local-name()='Pages']/*[local-name()='Page']/*[local-name()='Field']" />
          <xsl:for-each select="$fields">
            <xsl:variable name="p" select="position()" />
            <xsl:variable name="q" select="string(*[local-name()='Question'])" />
            <xsl:variable name="n">
              <xsl:choose>
                <xsl:when test="$q = ''"><xsl:value-of select="@ID" /></xsl:when>
                <xsl:otherwise><xsl:value-of select="$q" /></xsl:otherwise>
              </xsl:choose>
            </xsl:variable>
            <xsl:variable name="dup" select="count($fields[position() &lt; $p][string(*[local-name()='Question']) = $q])" />
            <xsl:variable name="name">
              <xsl:if test="translate(substring($n, 1, 1), '0123456789-.', '') = ''">_</xsl:if>
              <xsl:value-of select="$n" />
              <xsl:if test="$dup &gt; 0"><xsl:value-of select="concat('_', $dup + 1)" /></xsl:if>
            </xsl:variable>
            <xsl:element name="{$name}">
              <xsl:variable name="a" select="*[local-name()='Answers']/*[local-name()='Answer']" />
              <xsl:choose>
                <xsl:when test="count($a) = 1 and contains($a, ':') and substring-after($a, ':') = ''">
                  <xsl:value-of select="substring-before($a, ':')" />
                </xsl:when>
                <xsl:otherwise>
                  <xsl:for-each select="$a">
                    <xsl:if test="position() &gt; 1">,</xsl:if>
                    <xsl:value-of select="." />
                  </xsl:for-each>
                </xsl:otherwise>
              </xsl:choose>
            </xsl:element>
          </xsl:for-each>
        </Table>
      </xsl:for-each>
    </NewDataSet>
  </xsl:template>
</xsl:stylesheet>

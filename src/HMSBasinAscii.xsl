<?xml version="1.0" encoding="utf-8"?>
<!-- The basin model as the HMS basin file: the Basin header, then one block per element, each
     ending with End:. Empty values are left out. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text"/>
  <xsl:variable name="nl" select="'&#10;'"/>
  <xsl:template match="/Basin">
    <xsl:value-of select="concat('Basin: ', @Name, $nl, '     Unit System: Metric', $nl, 'End:', $nl)"/>
    <xsl:apply-templates select="*"/>
  </xsl:template>
  <xsl:template match="*">
    <xsl:value-of select="concat($nl, local-name(), ': ', @Name, $nl)"/>
    <xsl:apply-templates select="@Area | @Downstream"/>
    <xsl:if test="@LossRate != '' or @Transform != '' or @Baseflow != '' or @Route != ''">
      <xsl:value-of select="$nl"/>
      <xsl:apply-templates select="@LossRate | @Transform | @Baseflow | @Route"/>
    </xsl:if>
    <xsl:value-of select="concat('End:', $nl)"/>
  </xsl:template>
  <xsl:template match="@*">
    <xsl:if test=". != ''">
      <xsl:value-of select="concat('     ', local-name(), ': ', ., $nl)"/>
    </xsl:if>
  </xsl:template>
</xsl:stylesheet>

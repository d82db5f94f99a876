<?xml version="1.0" encoding="utf-8"?>
<!-- The grid cells as the HMS grid cell file: the parameter order, then per subbasin one GridCell
     line per cell. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text"/>
  <xsl:variable name="nl" select="'&#10;'"/>
  <xsl:template match="/GridCells">
    <xsl:value-of select="concat('Parameter Order: Xcoord Ycoord TravelLength Area', $nl, 'End:', $nl)"/>
    <xsl:for-each select="Subbasin">
      <xsl:value-of select="concat($nl, 'Subbasin: ', @Name, $nl)"/>
      <xsl:for-each select="GridCell">
        <xsl:value-of select="concat('     GridCell: ', @X, ' ', @Y, ' ', @TravelLength, ' ', @Area, $nl)"/>
      </xsl:for-each>
      <xsl:value-of select="concat('End:', $nl)"/>
    </xsl:for-each>
  </xsl:template>
</xsl:stylesheet>

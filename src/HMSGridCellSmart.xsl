<?xml version="1.0" encoding="utf-8"?>
<!-- The XML dump of the grid cells, grouped by subbasin. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" indent="yes"/>
  <xsl:key name="cells" match="Layer[@Tag='GridCell']/Row" use="Name"/>
  <xsl:template match="/GDB">
    <GridCells Name="{@Name}">
      <xsl:for-each select="Layer[@Tag='GridCell']/Row[generate-id() = generate-id(key('cells', Name)[1])]">
        <Subbasin Name="{Name}">
          <xsl:for-each select="key('cells', Name)">
            <GridCell X="{CELL_X}" Y="{CELL_Y}" TravelLength="{TravelLen}" Area="{CELL_Area}"/>
          </xsl:for-each>
        </Subbasin>
      </xsl:for-each>
    </GridCells>
  </xsl:template>
</xsl:stylesheet>

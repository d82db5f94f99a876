<?xml version="1.0" encoding="utf-8"?>
<!-- The XML dump of the HMS schematic, subbasins and rivers, as the elements of the basin model:
     each subbasin node with its area (map units squared / 1,000,000: square km from metres) and
     methods, each reach link with its routing method, each junction and sink node. An element finds
     its subbasin or river row by SrcOID, the OID of the feature it stands for. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" indent="yes"/>
  <xsl:key name="subbasin" match="Layer[@Tag='Subbasin']/Row" use="OBJECTID"/>
  <xsl:key name="river" match="Layer[@Tag='River']/Row" use="OBJECTID"/>
  <xsl:template match="/GDB">
    <Basin Name="{@Name}">
      <xsl:for-each select="Layer[@Tag='HMSNode']/Row[NodeType='Subbasin']">
        <xsl:variable name="s" select="key('subbasin', SrcOID)"/>
        <Subbasin Name="{Name}" Area="{format-number($s/Shape_Area div 1000000, '0.######')}" Downstream="{DSName}"
                  LossRate="{$s/LossMet}" Transform="{$s/TransMet}" Baseflow="{$s/BaseMet}"/>
      </xsl:for-each>
      <xsl:for-each select="Layer[@Tag='HMSLink']/Row[LinkType='Reach']">
        <Reach Name="{Name}" Downstream="{DSName}" Route="{key('river', SrcOID)/RouteMet}"/>
      </xsl:for-each>
      <xsl:for-each select="Layer[@Tag='HMSNode']/Row[NodeType='Junction' or NodeType='Sink']">
        <xsl:element name="{NodeType}">
          <xsl:attribute name="Name"><xsl:value-of select="Name"/></xsl:attribute>
          <xsl:attribute name="Downstream"><xsl:value-of select="DSName"/></xsl:attribute>
        </xsl:element>
      </xsl:for-each>
    </Basin>
  </xsl:template>
</xsl:stylesheet>

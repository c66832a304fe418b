<?xml version="1.0" encoding="utf-8"?>
<!-- Modèle par défaut de TGridDataExporter.ExportToXHTML : une page avec une table par grille
     exportée (document TGridExport écrit par ExportToXml). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" indent="yes"/>

  <xsl:template match="/TGridExport">
    <html>
      <head>
        <meta http-equiv="Content-Type" content="text/html; charset=utf-8"/>
        <title><xsl:value-of select="TGrid[1]/@title"/></title>
        <style type="text/css">
          table { border-collapse: collapse; }
          th, td { border: 1px solid #C0C0C0; }
          <xsl:for-each select="Styles/Style">
            .s<xsl:value-of select="@index"/> { <xsl:value-of select="."/> }
          </xsl:for-each>
        </style>
      </head>
      <body>
        <xsl:apply-templates select="TGrid"/>
      </body>
    </html>
  </xsl:template>

  <xsl:template match="TGrid">
    <table>
      <xsl:if test="string(@title) != ''">
        <caption><xsl:value-of select="@title"/></caption>
      </xsl:if>
      <tr>
        <xsl:for-each select="Columns/Column">
          <th>
            <xsl:choose>
              <xsl:when test="@fullText"><xsl:value-of select="@fullText"/></xsl:when>
              <xsl:otherwise><xsl:value-of select="@text"/></xsl:otherwise>
            </xsl:choose>
          </th>
        </xsl:for-each>
      </tr>
      <xsl:for-each select="Rows/Row">
        <tr class="s{@style}">
          <xsl:for-each select="Cell">
            <td class="s{@style}">
              <xsl:if test="position() = 1 and ../@indent">
                <xsl:attribute name="style">padding-left: <xsl:value-of select="../@indent"/>px;</xsl:attribute>
              </xsl:if>
              <xsl:choose>
                <xsl:when test="Checkbox[@state = 'Checked' or @state = 'InactiveChecked']">X</xsl:when>
                <xsl:otherwise><xsl:value-of select="Text"/></xsl:otherwise>
              </xsl:choose>
            </td>
          </xsl:for-each>
        </tr>
      </xsl:for-each>
    </table>
  </xsl:template>
</xsl:stylesheet>

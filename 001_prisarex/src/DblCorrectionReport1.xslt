<?xml version="1.0" encoding="utf-8"?>
<!-- Rapport du fichier corrigé : le fichier XML de DblReportsWriter.WriteRecordsToXmlFile
     (<Fichier><Champs><Champ id text type/></Champs><Ligne c1="..." .../></Fichier>)
     mis en tableau HTML, une colonne par attribut des lignes. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" indent="yes" />

  <xsl:key name="champ" match="/Fichier/Champs/Champ" use="@id" />

  <xsl:template match="/Fichier">
    <html>
      <head>
        <title>Fichier corrigé</title>
        <style type="text/css">
          table { border-collapse: collapse; font-family: sans-serif; font-size: 9pt; }
          th, td { border: 1px solid #999999; padding: 2px 4px; }
          th { background-color: #dddddd; }
          td.txt { mso-number-format: "\@"; }
          tr.grp td { border-top: 2px solid #000000; }
        </style>
      </head>
      <body>
        <table>
          <tr>
            <xsl:choose>
              <xsl:when test="Ligne">
                <xsl:for-each select="Ligne[1]/@*[not(substring(name(), string-length(name()) - 5) = '-class')]">
                  <th>
                    <xsl:variable name="c" select="key('champ', name())" />
                    <xsl:choose>
                      <xsl:when test="$c"><xsl:value-of select="$c[1]/@text" /></xsl:when>
                      <xsl:otherwise><xsl:value-of select="name()" /></xsl:otherwise>
                    </xsl:choose>
                  </th>
                </xsl:for-each>
              </xsl:when>
              <xsl:otherwise>
                <xsl:for-each select="Champs/Champ[generate-id() = generate-id(key('champ', @id)[1])]">
                  <th><xsl:value-of select="@text" /></th>
                </xsl:for-each>
              </xsl:otherwise>
            </xsl:choose>
          </tr>
          <xsl:apply-templates select="Ligne" />
        </table>
      </body>
    </html>
  </xsl:template>

  <xsl:template match="Ligne">
    <tr>
      <xsl:for-each select="@*[not(substring(name(), string-length(name()) - 5) = '-class')]">
        <td>
          <xsl:if test="../@*[name() = concat(name(current()), '-class')]">
            <xsl:attribute name="class">txt</xsl:attribute>
          </xsl:if>
          <xsl:value-of select="." />
        </td>
      </xsl:for-each>
    </tr>
  </xsl:template>
</xsl:stylesheet>

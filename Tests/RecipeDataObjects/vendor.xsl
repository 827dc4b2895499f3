<?xml version="1.0" encoding="utf-8"?>
<!-- Turns one dish of the vendor's menu into the recipe document that XMLIntegration reads. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:template match="/dish">
    <recipe id="{@code}" name="{@title}" createdDate="{@created}" modifiedDate="{@created}">
      <description><xsl:value-of select="intro"/></description>
      <mediaLibrary>
        <xsl:for-each select="photo">
          <media fileName="{@href}" type="url" description="{@caption}"><content><xsl:value-of select="@href"/></content></media>
        </xsl:for-each>
        <xsl:for-each select="picture">
          <media fileName="{@file}" type="dataimage" description="{@caption}"><xsl:value-of select="."/></media>
        </xsl:for-each>
      </mediaLibrary>
      <headerColumns ingredientTitle="Ingredients" procedureTitle="Method"><name>Amount</name></headerColumns>
      <headers><header><title>Serves</title><text><xsl:value-of select="@serves"/></text></header></headers>
      <steps>
        <step>
          <ingredients>
            <xsl:for-each select="ingredient">
              <ingredient><name><xsl:value-of select="."/></name><quantity><xsl:value-of select="@amount"/></quantity></ingredient>
            </xsl:for-each>
          </ingredients>
          <procedures><xsl:for-each select="method"><procedure><xsl:value-of select="."/></procedure></xsl:for-each></procedures>
        </step>
      </steps>
      <notes title="Tips"><xsl:for-each select="tip"><note><xsl:value-of select="."/></note></xsl:for-each></notes>
      <utensils title="Tools"><xsl:for-each select="tool"><utensil><xsl:value-of select="."/></utensil></xsl:for-each></utensils>
      <groups><xsl:for-each select="category"><group><xsl:value-of select="."/></group></xsl:for-each></groups>
      <linkedRecipes><xsl:for-each select="see"><linkedRecipe id="{@code}"/></xsl:for-each></linkedRecipes>
    </recipe>
  </xsl:template>
</xsl:stylesheet>

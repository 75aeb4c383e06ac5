<?xml version="1.0" encoding="utf-8"?>
<!-- Renders ChatPanel's conversation (chat/chatmessage, chat/systemmessage) as HTML. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8" indent="no" />
  <xsl:param name="emoticonsFolder" />
  <xsl:param name="fontName" select="'Tahoma'" />
  <xsl:param name="fontColor" select="'#000000'" />
  <xsl:param name="fontSize" select="11.25" />
  <xsl:param name="header" />
  <xsl:param name="excludeChat" select="'false'" />
  <!-- The emoticon codes in the order of ChatPanel's table: the n-th (from 0) is the image n.png. -->
  <xsl:variable name="codes"> (dog) (prt) :) :D ;-) :-O :P (H) :@ :S :$ :( :'( :| (A) (6) 8-| :-# :-* :^) |-) (Y) (B) ({) (8) (*) (O) (sn) (pi) (au) (um) (co) (st) (mo) (ap) (ip) (li) 8o| ^o) +o( *-) 8-) (C) (N) (D) (Z) (}) (^) (U) (G) (W) (~) (I) (S) (E) (K) (F) (L) (#) (@) </xsl:variable>

  <xsl:template match="/chat">
    <html>
      <head>
        <title>chat</title>
        <style type="text/css">
          body { margin: 5px; padding: 0px; line-height: 1.8em; border: solid 1px #333333;
          font: normal <xsl:value-of select="$fontSize" />pt "<xsl:value-of select="$fontName" />", Verdana, Arial, Helvetica, sans-serif;
          color: <xsl:value-of select="$fontColor" />; }
          p { margin: 0px; }
          .time { color: #808080; }
          .user { font-weight: bold; }
          .system { color: #806040; font-style: italic; }
        </style>
      </head>
      <body>
        <xsl:if test="string($header) != ''">
          <h3><xsl:value-of select="$header" /></h3>
        </xsl:if>
        <xsl:apply-templates select="chatmessage[$excludeChat != 'true'] | systemmessage" />
        <a id="bottom" name="bottom"></a>
      </body>
    </html>
  </xsl:template>

  <xsl:template match="chatmessage">
    <p class="chat"><span class="time">[<xsl:value-of select="@timestamp" />]</span>&#160;<span class="user"><xsl:value-of select="@user" />:</span>&#160;<xsl:apply-templates /></p>
  </xsl:template>

  <xsl:template match="systemmessage">
    <p class="system"><span class="time">[<xsl:value-of select="@timestamp" />]</span>&#160;<xsl:apply-templates /></p>
  </xsl:template>

  <xsl:template match="emo">
    <xsl:variable name="key" select="concat(' ', @id, ' ')" />
    <xsl:variable name="before" select="substring-before($codes, $key)" />
    <xsl:choose>
      <xsl:when test="contains($codes, $key)">
        <img src="{$emoticonsFolder}{string-length($before) - string-length(translate($before, ' ', ''))}.png" alt="{@id}" title="{@id}" />
      </xsl:when>
      <xsl:otherwise><xsl:value-of select="@id" /></xsl:otherwise>
    </xsl:choose>
  </xsl:template>

  <xsl:template match="link">
    <a href="{@url}" target="_blank">
      <xsl:if test="starts-with(@url, 'www.')"><xsl:attribute name="href">http://<xsl:value-of select="@url" /></xsl:attribute></xsl:if>
      <xsl:value-of select="@url" />
    </a>
  </xsl:template>
</xsl:stylesheet>

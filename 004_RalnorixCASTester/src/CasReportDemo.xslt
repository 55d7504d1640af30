<?xml version="1.0" encoding="utf-8"?>
<!-- CAS/Tester demo report: turns CasReportNNN.xml into plain HTML and shows the demo days left. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8"/>

  <xsl:template match="/Tests">
    <html>
      <head><title>CAS/Tester Demo Report - <xsl:value-of select="TestAssemblyShort"/></title></head>
      <body>
        <h1>CAS/Tester Report - DEMO Edition</h1>
        <p>Demo edition: <xsl:value-of select="DemoRemaining"/> days remaining.</p>
        <xsl:call-template name="header"/>
        <xsl:apply-templates select="SetupError"/>
        <xsl:apply-templates select="TestSummary"/>
        <h2>Tests</h2>
        <xsl:apply-templates select="Test"/>
      </body>
    </html>
  </xsl:template>

  <xsl:template name="header">
    <table border="0">
      <tr><td>Assembly</td><td><xsl:value-of select="TestAssembly"/></td></tr>
      <tr><td>Date</td><td><xsl:value-of select="@TestDate"/></td></tr>
      <tr><td>Command line</td><td><xsl:value-of select="CommandLine"/></td></tr>
    </table>
  </xsl:template>

  <xsl:template match="SetupError">
    <h2>Setup error</h2>
    <xsl:for-each select="SetupErrorLine"><p><xsl:value-of select="."/></p></xsl:for-each>
  </xsl:template>

  <xsl:template match="TestSummary">
    <h2>Summary</h2>
    <table border="1" cellpadding="3">
      <tr><th>Test</th><th>Result</th></tr>
      <xsl:for-each select="TestSummaryLine">
        <tr><td><xsl:value-of select="Description"/></td><td><xsl:value-of select="Result"/></td></tr>
      </xsl:for-each>
    </table>
  </xsl:template>

  <xsl:template match="Test">
    <h3><xsl:value-of select="@Description"/></h3>
    <xsl:apply-templates select="SecuritySetting"/>
    <xsl:for-each select="ProgressNote"><p><i><xsl:value-of select="."/></i></p></xsl:for-each>
    <xsl:choose>
      <xsl:when test="TestResult"><xsl:apply-templates select="TestResult"/></xsl:when>
      <xsl:otherwise><p>Passed</p></xsl:otherwise>
    </xsl:choose>
  </xsl:template>

  <xsl:template match="SecuritySetting">
    <p>Security settings: <xsl:value-of select="AssertType/@Type"/>
      <xsl:if test="@PermissionSet"> permission set <xsl:value-of select="@PermissionSet"/></xsl:if></p>
    <ul>
      <xsl:for-each select="Permission">
        <li><xsl:value-of select="@Type"/>
          <xsl:for-each select="PermissionAttribute">
            <xsl:text> </xsl:text><xsl:value-of select="@Name"/>=<xsl:value-of select="."/>
          </xsl:for-each>
        </li>
      </xsl:for-each>
    </ul>
  </xsl:template>

  <xsl:template match="TestResult">
    <div>
      <p><b><xsl:value-of select="@TestDescription"/></b></p>
      <xsl:if test="Comment"><p><xsl:value-of select="Comment"/></p></xsl:if>
      <xsl:for-each select="Exception">
        <p>Exception <xsl:value-of select="Type"/>: <xsl:value-of select="Message"/></p>
        <xsl:if test="StackTrace">
          <pre><xsl:for-each select="StackTrace/StackTraceLine"><xsl:value-of select="."/><xsl:text>&#10;</xsl:text></xsl:for-each></pre>
        </xsl:if>
      </xsl:for-each>
    </div>
  </xsl:template>

</xsl:stylesheet>

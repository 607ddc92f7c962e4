<?xml version="1.0" encoding="utf-8"?>
<!-- Shows a FatturaPA v1.2 invoice, as FEBuilder writes it, as an HTML page. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform"
                xmlns:p="http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2">
  <xsl:output method="html" encoding="utf-8" indent="yes"/>

  <xsl:template match="/p:FatturaElettronica">
    <html>
      <head>
        <title>Fattura elettronica</title>
        <style>
          body { font-family: sans-serif; font-size: 10pt; }
          table { border-collapse: collapse; width: 100%; margin-bottom: 12px; }
          th, td { border: 1px solid #999; padding: 2px 4px; text-align: left; }
          td.n { text-align: right; }
        </style>
      </head>
      <body>
        <xsl:apply-templates select="FatturaElettronicaHeader"/>
        <xsl:apply-templates select="FatturaElettronicaBody"/>
      </body>
    </html>
  </xsl:template>

  <xsl:template match="FatturaElettronicaHeader">
    <h2>Trasmissione</h2>
    <xsl:for-each select="DatiTrasmissione">
      <p>
        Trasmittente: <xsl:value-of select="IdTrasmittente/IdPaese"/><xsl:value-of select="IdTrasmittente/IdCodice"/>,
        progressivo <xsl:value-of select="ProgressivoInvio"/>,
        formato <xsl:value-of select="FormatoTrasmissione"/>,
        codice destinatario <xsl:value-of select="CodiceDestinatario"/>
      </p>
    </xsl:for-each>
    <h2>Cedente / prestatore</h2>
    <xsl:apply-templates select="CedentePrestatore"/>
    <h2>Cessionario / committente</h2>
    <xsl:apply-templates select="CessionarioCommittente"/>
  </xsl:template>

  <xsl:template match="CedentePrestatore | CessionarioCommittente">
    <p>
      <b>
        <xsl:value-of select="DatiAnagrafici/Anagrafica/Denominazione"/>
        <xsl:value-of select="DatiAnagrafici/Anagrafica/Nome"/>
        <xsl:text> </xsl:text>
        <xsl:value-of select="DatiAnagrafici/Anagrafica/Cognome"/>
      </b>
      <br/>
      <xsl:value-of select="Sede/Indirizzo"/><xsl:text> </xsl:text><xsl:value-of select="Sede/NumeroCivico"/>,
      <xsl:value-of select="Sede/CAP"/><xsl:text> </xsl:text><xsl:value-of select="Sede/Comune"/>
      (<xsl:value-of select="Sede/Provincia"/>) <xsl:value-of select="Sede/Nazione"/>
      <br/>
      Partita IVA: <xsl:value-of select="DatiAnagrafici/IdFiscaleIVA/IdPaese"/><xsl:value-of select="DatiAnagrafici/IdFiscaleIVA/IdCodice"/>,
      codice fiscale: <xsl:value-of select="DatiAnagrafici/CodiceFiscale"/>
      <xsl:if test="DatiAnagrafici/RegimeFiscale">, regime fiscale: <xsl:value-of select="DatiAnagrafici/RegimeFiscale"/></xsl:if>
    </p>
  </xsl:template>

  <xsl:template match="FatturaElettronicaBody">
    <xsl:for-each select="DatiGenerali/DatiGeneraliDocumento">
      <h2>Documento <xsl:value-of select="TipoDocumento"/> n. <xsl:value-of select="Numero"/> del <xsl:value-of select="Data"/></h2>
      <p>
        Totale documento: <xsl:value-of select="ImportoTotaleDocumento"/><xsl:text> </xsl:text><xsl:value-of select="Divisa"/>
        <xsl:for-each select="DatiRitenuta">
          <br/>Ritenuta <xsl:value-of select="TipoRitenuta"/>: <xsl:value-of select="ImportoRitenuta"/>
          (<xsl:value-of select="AliquotaRitenuta"/>%, causale <xsl:value-of select="CausalePagamento"/>)
        </xsl:for-each>
        <xsl:for-each select="DatiBollo">
          <br/>Bollo virtuale <xsl:value-of select="BolloVirtuale"/>: <xsl:value-of select="ImportoBollo"/>
        </xsl:for-each>
      </p>
    </xsl:for-each>
    <xsl:for-each select="DatiGenerali/DatiOrdineAcquisto | DatiGenerali/DatiContratto">
      <p>
        <xsl:value-of select="local-name()"/>: <xsl:value-of select="IdDocumento"/>
        <xsl:if test="Data"> del <xsl:value-of select="Data"/></xsl:if>
        <xsl:if test="CodiceCUP">, CUP <xsl:value-of select="CodiceCUP"/></xsl:if>
        <xsl:if test="CodiceCIG">, CIG <xsl:value-of select="CodiceCIG"/></xsl:if>
      </p>
    </xsl:for-each>

    <h3>Righe</h3>
    <table>
      <tr><th>N.</th><th>Codice</th><th>Descrizione</th><th>Quantità</th><th>UM</th><th>Prezzo</th><th>Totale</th><th>IVA %</th><th>Natura</th></tr>
      <xsl:for-each select="DatiBeniServizi/DettaglioLinee">
        <tr>
          <td><xsl:value-of select="NumeroLinea"/></td>
          <td><xsl:value-of select="CodiceArticolo/CodiceValore"/></td>
          <td><xsl:value-of select="Descrizione"/></td>
          <td class="n"><xsl:value-of select="Quantita"/></td>
          <td><xsl:value-of select="UnitaMisura"/></td>
          <td class="n"><xsl:value-of select="PrezzoUnitario"/></td>
          <td class="n"><xsl:value-of select="PrezzoTotale"/></td>
          <td class="n"><xsl:value-of select="AliquotaIVA"/></td>
          <td><xsl:value-of select="Natura"/></td>
        </tr>
      </xsl:for-each>
    </table>

    <h3>Riepilogo IVA</h3>
    <table>
      <tr><th>IVA %</th><th>Natura</th><th>Imponibile</th><th>Imposta</th><th>Esigibilità</th><th>Riferimento normativo</th></tr>
      <xsl:for-each select="DatiBeniServizi/DatiRiepilogo">
        <tr>
          <td class="n"><xsl:value-of select="AliquotaIVA"/></td>
          <td><xsl:value-of select="Natura"/></td>
          <td class="n"><xsl:value-of select="ImponibileImporto"/></td>
          <td class="n"><xsl:value-of select="Imposta"/></td>
          <td><xsl:value-of select="EsigibilitaIVA"/></td>
          <td><xsl:value-of select="RiferimentoNormativo"/></td>
        </tr>
      </xsl:for-each>
    </table>

    <xsl:for-each select="DatiPagamento">
      <h3>Pagamento (<xsl:value-of select="CondizioniPagamento"/>)</h3>
      <table>
        <tr><th>Modalità</th><th>Scadenza</th><th>Importo</th><th>Istituto</th><th>IBAN</th></tr>
        <xsl:for-each select="DettaglioPagamento">
          <tr>
            <td><xsl:value-of select="ModalitaPagamento"/></td>
            <td><xsl:value-of select="DataScadenzaPagamento"/></td>
            <td class="n"><xsl:value-of select="ImportoPagamento"/></td>
            <td><xsl:value-of select="IstitutoFinanziario"/></td>
            <td><xsl:value-of select="IBAN"/></td>
          </tr>
        </xsl:for-each>
      </table>
    </xsl:for-each>

    <xsl:if test="Allegati">
      <h3>Allegati</h3>
      <ul>
        <xsl:for-each select="Allegati">
          <li><xsl:value-of select="NomeAttachment"/> (<xsl:value-of select="FormatoAttachment"/>)</li>
        </xsl:for-each>
      </ul>
    </xsl:if>
  </xsl:template>
</xsl:stylesheet>

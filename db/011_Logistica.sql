-- Integraciones: one row per integration of a company with an outside service and the
-- transaction it serves (Trx); TramaEntrada is the request frame that the caller fills in
-- (@Name takes the value of the caller's field Name) or the connection's settings.
-- Callers: Logistica RNFedex/RNEstafeta (Conexion FEDEX/ESTAFETA, Trx COTIZAR, OBTGUIA, RASTREO),
-- M3 getInfoIntegracion and Websites getLinkPago (joined with M3FPInte on IdLorrinix, Conexion,
-- Trx), Websites' connectors (joined with TRXINTEGRACIONES on IdKatios, IdConexion; Canal WS).
-- IdLorrinix is IdKatios under its other name.
CREATE TABLE IF NOT EXISTS "Integraciones" (
    "IdKatios"     varchar(20) NOT NULL,
    "IdLorrinix"   varchar(20),
    "IdConexion"   varchar(30) NOT NULL,
    "Conexion"     varchar(30) NOT NULL,
    "Canal"        varchar(10) NOT NULL DEFAULT 'WS',
    "TRX"          varchar(30) NOT NULL DEFAULT '',
    "TramaEntrada" text,
    PRIMARY KEY ("IdKatios", "IdConexion", "TRX")
);

-- The demo company's carriers: SOAP frames for FedEx (rate v28, ship v25, track v19) and Estafeta
-- (quote, label, tracking). The callers' fields: CPOrigen, CPDestino, Peso, Guia.
INSERT INTO "Integraciones" ("IdKatios", "IdConexion", "Conexion", "TRX", "TramaEntrada") VALUES
('DEMO', 'FEDEX', 'FEDEX', 'COTIZAR',
 '<RateRequest><WebAuthenticationDetail><UserCredential><Key>DEMOKEY</Key><Password>DEMOPWD</Password></UserCredential></WebAuthenticationDetail>'
 '<ClientDetail><AccountNumber>100000001</AccountNumber><MeterNumber>200000001</MeterNumber></ClientDetail><Version><ServiceId>crs</ServiceId><Major>28</Major><Intermediate>0</Intermediate><Minor>0</Minor></Version>'
 '<RequestedShipment><DropoffType>REGULAR_PICKUP</DropoffType><ServiceType>FEDEX_EXPRESS_SAVER</ServiceType><PackagingType>YOUR_PACKAGING</PackagingType>'
 '<Shipper><Address><PostalCode>@CPOrigen</PostalCode><CountryCode>MX</CountryCode></Address></Shipper><Recipient><Address><PostalCode>@CPDestino</PostalCode><CountryCode>MX</CountryCode></Address></Recipient>'
 '<PackageCount>1</PackageCount><RequestedPackageLineItems><SequenceNumber>1</SequenceNumber><GroupPackageCount>1</GroupPackageCount><Weight><Units>KG</Units><Value>@Peso</Value></Weight></RequestedPackageLineItems></RequestedShipment></RateRequest>'),
('DEMO', 'FEDEX', 'FEDEX', 'OBTGUIA',
 '<v25:ProcessShipmentRequest><v25:WebAuthenticationDetail><v25:UserCredential><v25:Key>DEMOKEY</v25:Key><v25:Password>DEMOPWD</v25:Password></v25:UserCredential></v25:WebAuthenticationDetail>'
 '<v25:ClientDetail><v25:AccountNumber>100000001</v25:AccountNumber><v25:MeterNumber>200000001</v25:MeterNumber></v25:ClientDetail><v25:Version><v25:ServiceId>ship</v25:ServiceId><v25:Major>25</v25:Major><v25:Intermediate>0</v25:Intermediate><v25:Minor>0</v25:Minor></v25:Version>'
 '<v25:RequestedShipment><v25:DropoffType>REGULAR_PICKUP</v25:DropoffType><v25:ServiceType>FEDEX_EXPRESS_SAVER</v25:ServiceType><v25:PackagingType>YOUR_PACKAGING</v25:PackagingType>'
 '<v25:Shipper><v25:Address><v25:PostalCode>@CPOrigen</v25:PostalCode><v25:CountryCode>MX</v25:CountryCode></v25:Address></v25:Shipper><v25:Recipient><v25:Address><v25:PostalCode>@CPDestino</v25:PostalCode><v25:CountryCode>MX</v25:CountryCode></v25:Address></v25:Recipient>'
 '<v25:LabelSpecification><v25:LabelFormatType>COMMON2D</v25:LabelFormatType><v25:ImageType>PNG</v25:ImageType></v25:LabelSpecification>'
 '<v25:PackageCount>1</v25:PackageCount><v25:RequestedPackageLineItems><v25:SequenceNumber>1</v25:SequenceNumber><v25:Weight><v25:Units>KG</v25:Units><v25:Value>@Peso</v25:Value></v25:Weight></v25:RequestedPackageLineItems></v25:RequestedShipment></v25:ProcessShipmentRequest>'),
('DEMO', 'FEDEX', 'FEDEX', 'RASTREO',
 '<v19:TrackRequest><v19:WebAuthenticationDetail><v19:UserCredential><v19:Key>DEMOKEY</v19:Key><v19:Password>DEMOPWD</v19:Password></v19:UserCredential></v19:WebAuthenticationDetail>'
 '<v19:ClientDetail><v19:AccountNumber>100000001</v19:AccountNumber><v19:MeterNumber>200000001</v19:MeterNumber></v19:ClientDetail><v19:Version><v19:ServiceId>trck</v19:ServiceId><v19:Major>19</v19:Major><v19:Intermediate>0</v19:Intermediate><v19:Minor>0</v19:Minor></v19:Version>'
 '<v19:SelectionDetails><v19:PackageIdentifier><v19:Type>TRACKING_NUMBER_OR_DOORTAG</v19:Type><v19:Value>@Guia</v19:Value></v19:PackageIdentifier></v19:SelectionDetails></v19:TrackRequest>'),
('DEMO', 'ESTAFETA', 'ESTAFETA', 'COTIZAR',
 '<FrecuenciaCotizador xmlns="http://www.estafeta.com/"><idusuario>1</idusuario><usuario>demo</usuario><contra>demo</contra><esFrecuencia>false</esFrecuencia><esLista>true</esLista>'
 '<tipoEnvio><EsPaquete>true</EsPaquete><Largo>30</Largo><Peso>@Peso</Peso><Alto>20</Alto><Ancho>20</Ancho></tipoEnvio>'
 '<datosOrigen><string>@CPOrigen</string></datosOrigen><datosDestino><string>@CPDestino</string></datosDestino></FrecuenciaCotizador>'),
('DEMO', 'ESTAFETA', 'ESTAFETA', 'OBTGUIA',
 '<in0 xmlns:dto="http://dto.estafetalabel.webservices.estafeta.com" xsi:type="dto:EstafetaLabelRequest"><customerNumber>0000001</customerNumber>'
 '<labelDescriptionList><content>Paquete</content><numberOfLabels>1</numberOfLabels><serviceTypeId>70</serviceTypeId><weight>@Peso</weight>'
 '<originInfo><zipCode>@CPOrigen</zipCode><city>Origen</city></originInfo><destinationInfo><zipCode>@CPDestino</zipCode><city>Destino</city></destinationInfo></labelDescriptionList>'
 '<labelDescriptionListCount>1</labelDescriptionListCount><login>demo</login><password>demo</password><paperType>1</paperType><suscriberId>1</suscriberId><valid>true</valid></in0>'),
('DEMO', 'ESTAFETA', 'ESTAFETA', 'RASTREO',
 '<ExecuteQuery xmlns="http://www.estafeta.com/"><suscriberId>1</suscriberId><login>demo</login><password>demo</password>'
 '<searchType><type>L</type><waybillList><waybillType>G</waybillType><waybills><string>@Guia</string></waybills></waybillList></searchType></ExecuteQuery>')
ON CONFLICT DO NOTHING;

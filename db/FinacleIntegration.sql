-- FinacleIntegration database: request rows, stored request/response XML, interface parameters,
-- error descriptions and AMC orders, with the stored procedures the program calls through
-- CommonLib.NewDal ("Proc @A=1" runs as "SELECT * FROM Proc(A => 1)"). Re-runnable.

DROP TABLE IF EXISTS Request_Profile, Request_XML, Interface_Parameters, Error_Codes, AMC_Orders CASCADE;
DROP TYPE IF EXISTS ClientinfoPackage CASCADE;

-- The channel inserts one row per request before it calls the program.
CREATE TABLE Request_Profile (
    Request_ID              integer PRIMARY KEY,
    Interface_ID            integer,
    Request_Status          integer NOT NULL DEFAULT 1,
    Request_ProcessTime     timestamp,
    Request_CompleteTime    timestamp,
    Status                  text,
    -- canned reply file read in Stub mode (DeploymentMode 0)
    BankingResponseFileName text
);

-- Request_XML_Type: 1 answer to the channel, 2 request sent, 3 host reply,
-- 4/5, 6/7, ... per-holder request/reply of the client jobs, 6 raw socket reply.
CREATE TABLE Request_XML (
    Request_ID       integer NOT NULL,
    Request_XML_Type integer NOT NULL,
    XMLText          text,
    PRIMARY KEY (Request_ID, Request_XML_Type)
);

CREATE TABLE Interface_Parameters (
    InterfaceID      integer NOT NULL,
    Integration_Type integer NOT NULL,
    ParametersXML    text NOT NULL,
    PRIMARY KEY (InterfaceID, Integration_Type)
);

CREATE TABLE Error_Codes (
    RespCode  text PRIMARY KEY,
    ErrorDesc text NOT NULL
);

CREATE TABLE AMC_Orders (
    Orderno              bigint PRIMARY KEY,
    ChannelBankAccCode   text,
    AmcSchemeBankAccCode text,
    Request_ID           integer,
    Payment_Status       text
);

CREATE OR REPLACE FUNCTION UspGetInterfaceParametersXML(InterfaceID integer, Integration_Type integer)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT p.ParametersXML FROM Interface_Parameters p WHERE p.InterfaceID = $1 AND p.Integration_Type = $2
$$;

CREATE OR REPLACE FUNCTION UspGetErrorDesc(RespCode text)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT e.ErrorDesc FROM Error_Codes e WHERE e.RespCode = $1
$$;

CREATE OR REPLACE FUNCTION uspgetAMCSchemeDetails(orderno bigint)
RETURNS SETOF AMC_Orders LANGUAGE sql STABLE AS $$
    SELECT * FROM AMC_Orders o WHERE o.Orderno = $1
$$;

-- Sets the payment status of the request's order(s) to Data/Status of the request's answer (type 1).
CREATE OR REPLACE FUNCTION usp_updatertapaymentstatus(Request_ID integer)
RETURNS integer LANGUAGE plpgsql AS $$
DECLARE
    v_answer text;
    v_count integer;
BEGIN
    SELECT x.XMLText INTO v_answer FROM Request_XML x WHERE x.Request_ID = $1 AND x.Request_XML_Type = 1;
    IF v_answer IS NULL OR NOT xml_is_well_formed_document(v_answer) THEN
        RETURN 0;
    END IF;
    UPDATE AMC_Orders o SET Payment_Status = (xpath('/*/Data/Status/text()', v_answer::xml))[1]::text
     WHERE o.Request_ID = $1;
    GET DIAGNOSTICS v_count = ROW_COUNT;
    RETURN v_count;
END
$$;

-- Closes a client request: status, the named time column and the Status text (Success / Failed).
CREATE OR REPLACE FUNCTION UspUpdateRequestStatus_clientinfo(Request_ID integer, Request_Status integer, RquestStatusDateTimeColumnName text, status text)
RETURNS integer LANGUAGE plpgsql AS $$
DECLARE
    v_count integer;
BEGIN
    EXECUTE format('UPDATE Request_Profile SET Request_Status = $1, %I = now(), Status = $2 WHERE Request_ID = $3', lower($3))
      USING $2, $4, $1;
    GET DIAGNOSTICS v_count = ROW_COUNT;
    RETURN v_count;
END
$$;

CREATE TYPE ClientinfoPackage AS (custid text, status text, Request_XML_Type integer, RequestOutput text);

-- mode 1: the account inquiry's reply (type 3): SUCCESS then one row per CustId, or its status.
-- mode 2: the HostTransaction Status of the reply stored under Request_XML_Type.
-- mode 0: the stored replies (type 3 and the odd types from 5) in type order.
CREATE OR REPLACE FUNCTION Usp_GetPackageClientinfo(Request_ID integer, mode integer, Request_XML_Type integer DEFAULT NULL)
RETURNS SETOF ClientinfoPackage
LANGUAGE plpgsql STABLE AS $$
DECLARE
    v_reply text;
    v_status text;
BEGIN
    IF $2 = 0 THEN
        RETURN QUERY SELECT NULL::text, NULL::text, x.Request_XML_Type, x.XMLText FROM Request_XML x
         WHERE x.Request_ID = $1 AND (x.Request_XML_Type = 3 OR (x.Request_XML_Type >= 5 AND x.Request_XML_Type % 2 = 1))
         ORDER BY x.Request_XML_Type;
        RETURN;
    END IF;
    SELECT x.XMLText INTO v_reply FROM Request_XML x
     WHERE x.Request_ID = $1 AND x.Request_XML_Type = CASE WHEN $2 = 1 THEN 3 ELSE $3 END;
    IF v_reply IS NULL THEN
        RETURN;
    END IF;
    IF xml_is_well_formed_document(v_reply) THEN
        v_status := (xpath('//*[local-name()=''HostTransaction'']/*[local-name()=''Status'']/text()', v_reply::xml))[1]::text;
    END IF;
    v_status := coalesce(v_status, 'FAILURE');
    IF $2 = 2 THEN
        RETURN QUERY SELECT NULL::text, v_status, $3, NULL::text;
    ELSIF v_status <> 'SUCCESS' THEN
        RETURN QUERY SELECT v_status, NULL::text, 3, NULL::text;
    ELSE
        RETURN QUERY SELECT 'SUCCESS'::text, NULL::text, 3, NULL::text
         UNION ALL
        SELECT c::text, NULL::text, 3, NULL::text
          FROM unnest(xpath('//*[local-name()=''CustId'']/text()', v_reply::xml)) AS c;
    END IF;
END
$$;

INSERT INTO Error_Codes (RespCode, ErrorDesc) VALUES
    ('000', 'Success'),
    ('114', 'Invalid account number'),
    ('116', 'Insufficient funds'),
    ('CommunicationFailed', 'communication failed, the host could not be reached'),
    ('XMLTransformation', 'Error while transforming the host response'),
    ('KYC404', 'PAN not registered with the KYC agency');

-- Integration_Type 6: the individual parameters each interface's builders read.
INSERT INTO Interface_Parameters (InterfaceID, Integration_Type, ParametersXML) VALUES
    (3, 6, '<Parameters><TRAN_IP>127.0.0.1</TRAN_IP><TRAN_PORT>9101</TRAN_PORT><CDCI_TIME_OUT>5000</CDCI_TIME_OUT><CustIDLeftTrim>4</CustIDLeftTrim><STANLen>12</STANLen><AcctIdPrefix>BM3</AcctIdPrefix><AcctIdFirstSpaceLen>8</AcctIdFirstSpaceLen><AcctIdSecondSpaceLen>4</AcctIdSecondSpaceLen><MessageType>1200</MessageType><ProcCode>310000</ProcCode><TxnAmt>0000000000000000</TxnAmt><FuncCode>200</FuncCode><AcqInstIdenCode>504642</AcqInstIdenCode><CurDef>INR</CurDef><DeliveryChannelCtrlID>IPL</DeliveryChannelCtrlID></Parameters>'),
    (6, 6, '<Parameters><TRAN_IP>127.0.0.1</TRAN_IP><TRAN_PORT>9101</TRAN_PORT><CDCI_TIME_OUT>5000</CDCI_TIME_OUT><AcctIdPrefix>BM3</AcctIdPrefix><AcctIdFirstSpaceLen>8</AcctIdFirstSpaceLen><AcctIdSecondSpaceLen>4</AcctIdSecondSpaceLen><MessageType>1200</MessageType><ProcCode>480000</ProcCode><FuncCode>200</FuncCode><AcqInstIdenCode>504642</AcqInstIdenCode><CurDef>INR</CurDef><DeliveryChannelCtrlID>IPL</DeliveryChannelCtrlID></Parameters>'),
    (73, 6, '<Parameters><KYC_URL>http://127.0.0.1:9102/kyc/</KYC_URL></Parameters>'),
    (75, 6, '<Parameters><webserviceURL>http://127.0.0.1:9102/finacle/</webserviceURL></Parameters>'),
    (76, 6, '<Parameters><TRAN_IP>127.0.0.1</TRAN_IP><TRAN_PORT>9101</TRAN_PORT><CDCI_TIME_OUT>5000</CDCI_TIME_OUT><AcctIdPrefix>BM3</AcctIdPrefix><AcctIdFirstSpaceLen>8</AcctIdFirstSpaceLen><AcctIdSecondSpaceLen>4</AcctIdSecondSpaceLen><MessageType>1200</MessageType><ProcCode>970000</ProcCode><TxnAmt>0000000000000000</TxnAmt><STAN>000000000001</STAN><FuncCode>200</FuncCode><AcqInstIdenCode>504642</AcqInstIdenCode><Identification1>IPL</Identification1><Identification2>IPLTERMINAL00001</Identification2><Identification3>IPLMERCHANT0001</Identification3><Currency>INR</Currency><DeliveryChannelCtrlID>IPL</DeliveryChannelCtrlID><PvtDataField125>88|PN|ac|</PvtDataField125></Parameters>'),
    (77, 6, '<Parameters><webserviceURL>http://127.0.0.1:9102/finacle/</webserviceURL></Parameters>'),
    (78, 6, '<Parameters><TRAN_IP>127.0.0.1</TRAN_IP><TRAN_PORT>9101</TRAN_PORT><CDCI_TIME_OUT>5000</CDCI_TIME_OUT><MessageType>1200</MessageType><ProcCode>970000</ProcCode><TxnAmt>0000000000000000</TxnAmt><STANLen>12</STANLen><FuncCode>200</FuncCode><AcqInstIdenCode>504642</AcqInstIdenCode><Identification1>IPL</Identification1><Identification2>IPLTERMINAL00001</Identification2><Identification3>IPLMERCHANT0001</Identification3><CurDef>INR</CurDef><DeliveryChannelCtrlID>IPL</DeliveryChannelCtrlID></Parameters>'),
    (80, 6, '<Parameters><webserviceURL>http://127.0.0.1:9102/finacle/</webserviceURL></Parameters>'),
    (81, 6, '<Parameters><TRAN_IP>127.0.0.1</TRAN_IP><TRAN_PORT>9101</TRAN_PORT><CDCI_TIME_OUT>5000</CDCI_TIME_OUT><AcctIdPrefix>BM3</AcctIdPrefix><AcctIdFirstSpaceLen>8</AcctIdFirstSpaceLen><AcctIdSecondSpaceLen>4</AcctIdSecondSpaceLen><MessageType>1200</MessageType><ProcCode>970000</ProcCode><TxnAmt>0000000000000000</TxnAmt><STANLen>12</STANLen><FuncCode>200</FuncCode><AcqInstIdenCode>504642</AcqInstIdenCode><Identification1>IPL</Identification1><Identification2>IPLTERMINAL00001</Identification2><Identification3>IPLMERCHANT0001</Identification3><CurDef>INR</CurDef><DeliveryChannelCtrlID>IPL</DeliveryChannelCtrlID></Parameters>');

#!/usr/bin/env bash
# Starts the data web service stand-in (stubs/WebService, SOAP on 127.0.0.1:8080) unless it answers already.
url=http://127.0.0.1:8080/WebService.asmx
curl -s -o /dev/null "$url?wsdl" && exit 0
nohup mono "$(dirname "$0")/WebService/bin/WebService.exe" 8080 > /tmp/erp-webservice.log 2>&1 &
echo $! > /tmp/erp-webservice.pid
for i in $(seq 60); do curl -sf -o /dev/null "$url?wsdl" && exit 0; sleep 0.5; done
echo "web service stand-in did not start, see /tmp/erp-webservice.log" >&2; exit 1

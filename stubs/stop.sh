#!/usr/bin/env bash
# Stops the stand-ins (SQL Server, web service) that this machine runs, so the next start loads db/ afresh.
pkill -f 'SqlServer.exe [0-9]' ; pkill -f 'WebService.exe [0-9]'
for _ in $(seq 50); do pgrep -f 'SqlServer.exe [0-9]|WebService.exe [0-9]' >/dev/null || exit 0; sleep 0.1; done

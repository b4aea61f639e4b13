#!/usr/bin/env bash
# Installs what the programs need here, starts PostgreSQL (the Oracle database's stand-in) and
# makes its user, database and SMS_Q table. It can run twice.
set -euo pipefail
cd "$(dirname "$0")/.."
if ! command -v mono-service >/dev/null || ! command -v xvfb-run >/dev/null || ! command -v pg_ctlcluster >/dev/null; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete xvfb xauth postgresql
fi
service postgresql start
as_postgres() { su postgres -c "psql -v ON_ERROR_STOP=1 -tAc \"$1\""; }
[ -n "$(as_postgres "SELECT 1 FROM pg_roles WHERE rolname = 'taqnyat'")" ] ||
  as_postgres "CREATE USER taqnyat PASSWORD 'taqnyat'"
[ -n "$(as_postgres "SELECT 1 FROM pg_database WHERE datname = 'taqnyat'")" ] ||
  as_postgres "CREATE DATABASE taqnyat OWNER taqnyat"
export PGPASSWORD=taqnyat
db() { psql -h 127.0.0.1 -U taqnyat -d taqnyat -v ON_ERROR_STOP=1 -tA "$@"; }
[ -n "$(db -c "SELECT to_regclass('sms_q')")" ] || db -f 002_TaqnyatServiceSendSMS1/src/SMS_Q.sql

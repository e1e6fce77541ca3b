#!/usr/bin/env bash
# Starts BelbeTor: MariaDB when it is down, the database from db/schema.sql when it is missing,
# then builds and runs BelbeTor.exe under Mono.
set -e
cd "$(dirname "$0")"
mariadb-admin ping >/dev/null 2>&1 || service mariadb start
if ! mariadb -e "USE belbetor" 2>/dev/null; then
  mariadb -e "CREATE DATABASE belbetor CHARACTER SET utf8mb4;
    CREATE USER IF NOT EXISTS 'belbetor'@'127.0.0.1' IDENTIFIED BY 'belbetor';
    GRANT ALL ON belbetor.* TO 'belbetor'@'127.0.0.1';"
  mariadb belbetor < db/schema.sql
fi
dotnet build src/BelbeTor.vbproj -nologo -v q
cd src/bin/Debug/net48
# An empty BillSaveFolder becomes $HOME/POS_Bills in the built config (C:\POS_Bills fails under Mono).
sed -i -E "/name=\"BillSaveFolder\"/,/<\/setting>/ s#<value */>|<value></value>#<value>$HOME/POS_Bills</value>#" BelbeTor.exe.config
MONO_IOMAP=all exec mono BelbeTor.exe

#!/bin/bash
# Stand-in for the central and the local SQL Server: starts Debian's MariaDB (the ADO stand-in talks to it in its
# MSSQL mode), creates the login synstocks (password synstocks) and, where they are missing, the databases DB_1C8_1
# (central) and Cashier (local) from src/Schema.sql. Safe to run again.
set -e
here=$(dirname "$(readlink -f "$0")")
mariadb -e 'SELECT 1' >/dev/null 2>&1 || service mariadb start
mariadb -e "CREATE USER IF NOT EXISTS synstocks@localhost IDENTIFIED BY 'synstocks'; GRANT ALL ON *.* TO synstocks@localhost"
for database in DB_1C8_1 Cashier; do
    mariadb -e "USE $database" 2>/dev/null || { mariadb -e "CREATE DATABASE $database" && mariadb "$database" < "$here/../src/Schema.sql"; }
done

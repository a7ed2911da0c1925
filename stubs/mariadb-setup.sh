#!/usr/bin/env bash
# Stands in for the program's SQL Server: installs Debian's MariaDB, runs it with sql_mode=MSSQL (and
# NO_BACKSLASH_ESCAPES, as a backslash in a T-SQL string is a plain character) and
# lower_case_table_names=1, creates one database per SQL Server schema (dbo, stat, exe, med), loads
# db/schema.sql into dbo and makes the OS user running this script a MariaDB account (unix socket, no
# password) and an active administrator in dbo.Users. Running it again changes nothing, unless
# db/schema.sql changed: then dbo is loaded anew.
set -euo pipefail
cd "$(dirname "$0")/.."

SOCK=/run/mysqld/mysqld.sock
DATADIR=/var/lib/mysql
STAMP=/var/lib/brisatec-schema.sha256
OSUSER=$(id -un)
SUDO=""
[ "$(id -u)" -eq 0 ] || SUDO=sudo

# The settings go in before the package initialises the data directory: lower_case_table_names only
# takes effect for a data directory made with it.
$SUDO mkdir -p /etc/mysql/mariadb.conf.d
$SUDO tee /etc/mysql/mariadb.conf.d/90-brisatec.cnf >/dev/null <<'EOF'
[mariadbd]
sql_mode = MSSQL,NO_BACKSLASH_ESCAPES
lower_case_table_names = 1
EOF

if ! command -v mariadbd >/dev/null; then
    $SUDO apt-get update -qq
    $SUDO env DEBIAN_FRONTEND=noninteractive apt-get install -y -qq -o Dpkg::Options::=--force-confold mariadb-server >/dev/null
fi

sql() { $SUDO mariadb --protocol=socket -S "$SOCK" -u root "$@"; }

if ! $SUDO mariadb-admin --protocol=socket -S "$SOCK" -u root ping >/dev/null 2>&1; then
    [ -d "$DATADIR/mysql" ] || $SUDO mariadb-install-db --user=mysql --datadir="$DATADIR" >/dev/null
    $SUDO mkdir -p /run/mysqld
    $SUDO chown mysql:mysql /run/mysqld
    # No service manager here: the server runs in the background, detached from this script.
    $SUDO setsid mariadbd-safe --user=mysql </dev/null >/dev/null 2>&1 &
    for _ in $(seq 60); do
        $SUDO mariadb-admin --protocol=socket -S "$SOCK" -u root ping >/dev/null 2>&1 && break
        sleep 1
    done
fi
sql -e "SELECT 1" >/dev/null

# A data directory made before the settings above keeps tables with upper-case file names, which
# lower_case_table_names=1 no longer finds: those databases are made anew.
for db in dbo stat exe med; do
    if [ -n "$(sql -N -e "SELECT 1 FROM information_schema.TABLES WHERE TABLE_SCHEMA='$db' AND BINARY TABLE_NAME <> BINARY LOWER(TABLE_NAME) LIMIT 1")" ]; then
        sql -e "DROP DATABASE $db"
        $SUDO rm -f "$STAMP"
    fi
    sql -e "CREATE DATABASE IF NOT EXISTS $db"
done

SUM=$(sha256sum db/schema.sql | cut -d' ' -f1)
if [ "$($SUDO cat "$STAMP" 2>/dev/null)" != "$SUM" ] || [ -z "$(sql -N -e "SHOW TABLES FROM dbo LIKE 'users'")" ]; then
    sql -e "DROP DATABASE dbo; CREATE DATABASE dbo"
    # SQL Server's extended properties (MS_Description, MS_Tooltip) of an object, or of its column or
    # parameter (MinorName, '' for the object itself): MariaDB keeps none for a view or a parameter, so
    # they live in this table, which db/schema.sql fills and TSqlRewriter.vb reads.
    sql dbo -e "CREATE TABLE extended_properties (SchemaName VARCHAR(64) NOT NULL, ObjectName VARCHAR(64) NOT NULL,
        MinorName VARCHAR(128) NOT NULL DEFAULT '', Name VARCHAR(128) NOT NULL, Value VARCHAR(4000))"
    sql dbo < db/schema.sql
    echo "$SUM" | $SUDO tee "$STAMP" >/dev/null
fi

sql <<EOF
CREATE USER IF NOT EXISTS '$OSUSER'@'localhost' IDENTIFIED VIA unix_socket;
GRANT ALL PRIVILEGES ON *.* TO '$OSUSER'@'localhost' WITH GRANT OPTION;
INSERT INTO dbo.Users (Name, WindowsUserName, CreatedBy, CreateTime, ModifyTime)
    SELECT '$OSUSER', '$OSUSER', 'setup', NOW(3), NOW(3) FROM DUAL
    WHERE NOT EXISTS (SELECT 1 FROM dbo.Users WHERE WindowsUserName = '$OSUSER');
UPDATE dbo.Users SET IsInactive = 0, isAdministrator = 1, ProductionModule = 1, IncomingStockModule = 1,
    StockModule = 1, StockTakingModule = 1, InventoryListModule = 1, GoodsArrivalModule = 1,
    GoodsReleaseModule = 1, StatisticsModule = 1
    WHERE WindowsUserName = '$OSUSER';
EOF
echo "MariaDB ready on $SOCK (databases dbo, stat, exe, med; user $OSUSER)"

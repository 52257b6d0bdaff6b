#!/usr/bin/env bash
# Starts MariaDB when it is not running, creates the database and its user, loads db/schema.sql and
# tests/*.sql, builds everything, then runs the tests under mono (or, with "example", the example).
set -e
cd "$(dirname "$0")"
mysqladmin ping --silent 2>/dev/null || service mariadb start
mysql -e "CREATE DATABASE IF NOT EXISTS clinic CHARACTER SET utf8mb4;
  CREATE USER IF NOT EXISTS 'report'@'127.0.0.1' IDENTIFIED BY 'report'; GRANT ALL ON clinic.* TO 'report'@'127.0.0.1';"
cat db/schema.sql tests/*.sql | mysql --default-character-set=utf8mb4 clinic
dotnet build DLL_Report.slnx -nologo -v q -clp:ErrorsOnly
if [ "$1" = example ]; then
  mono example/bin/Debug/net48/Example.exe
else
  # The runner is the executable here, so it runs from beside the tests, as Report_Image is found there.
  # One test at a time: libgdiplus can crash when two barcodes draw their text at once.
  cp -n ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/* tests/bin/Debug/net48/
  mono tests/bin/Debug/net48/xunit.console.exe tests/bin/Debug/net48/DLLReport.Tests.dll -parallel none
fi

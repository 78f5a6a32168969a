#!/bin/bash
# Makes the sample survey data for the ArcObjects stand-in from survey.sql (uses the sqlite3 tool):
# OUTDIR/survey.mdb (the SQLite file), OUTDIR/survey.gdb/gdb.sqlite (a File GDB folder with the
# same data) and OUTDIR/survey.lms (a connection file naming survey.mdb). Old files are replaced.
set -euo pipefail
out="${1:?usage: make-sample.sh OUTDIR}"
here="$(cd "$(dirname "$0")" && pwd)"
mkdir -p "$out"
rm -rf "$out/survey.mdb" "$out/survey.gdb" "$out/survey.lms"
sqlite3 "$out/survey.mdb" < "$here/survey.sql"
mkdir "$out/survey.gdb"
cp "$out/survey.mdb" "$out/survey.gdb/gdb.sqlite"
printf 'DBTYPE=SDE\nDATABASE=survey.mdb\n' > "$out/survey.lms"

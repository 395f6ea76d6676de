#!/bin/bash
# Installs the suite's database through the installer's own code, as its page script does: signs in to
# /lanvoVan/install.aspx, tests the SQL connection (btnConnect's partial postback, then CheckSqlConnection) and
# runs InstallDatabase step by step. Needs the web host (scripts/webhost.sh) and the SQL Server stand-in.
#   scripts/installdb.sh   (settings: LANVOVAN_URL, LANVOVAN_SQLSERVER, LANVOVAN_SQLLOGIN, LANVOVAN_SQLPASSWORD,
#                           LANVOVAN_APPLOGIN, LANVOVAN_APPPASSWORD, LANVOVAN_ADMINPASSWORD, LANVOVAN_SAMPLEDATA)
# The application's own SQL login (created by the installer) goes into the settings and the config files.
set -e
URL="${LANVOVAN_URL:-http://127.0.0.1:8080/lanvoVan/}"
SERVER="${LANVOVAN_SQLSERVER:-127.0.0.1,14330}"
LOGIN="${LANVOVAN_SQLLOGIN:-sa}"
PASSWORD="${LANVOVAN_SQLPASSWORD:-sa}"
APPLOGIN="${LANVOVAN_APPLOGIN:-versasrs}"
APPPASSWORD="${LANVOVAN_APPPASSWORD:-versasrs}"
ADMINPASSWORD="${LANVOVAN_ADMINPASSWORD:-admin}"
SAMPLEDATA="${LANVOVAN_SAMPLEDATA:-YES,YES,YES,YES,YES,YES,YES,YES,YES,YES}"
JAR="$(mktemp)"; PAGE="$(mktemp)"
trap 'rm -f "$JAR" "$PAGE"' EXIT

field() { grep -o "id=\"$1\"[^>]*value=\"[^\"]*\"" "$PAGE" | head -1 | sed 's/.*value="//;s/"$//;s/&amp;/\&/g'; }
postpage() { # posts the last page's hidden fields plus the given ones
  local args=()
  for f in __VIEWSTATE __VIEWSTATEGENERATOR __EVENTVALIDATION __EVENTTARGET __EVENTARGUMENT; do
    args+=(--data-urlencode "$f=$(field $f)")
  done
  curl -sf -b "$JAR" -c "$JAR" "${URL}install.aspx" "${args[@]}" "$@"
}
service() { # form-encoded POST to a dbinstall web method; "+" travels as "plus"; prints the answer's text
  local method="$1"; shift; local args=()
  for a in "$@"; do args+=(--data-urlencode "${a//+/plus}"); done
  curl -sf -b "$JAR" -c "$JAR" "${URL}services/dbinstall.asmx/$method" "${args[@]}" | tr -d '\r\n' | sed 's/.*<string[^>]*>//;s/<\/string>.*//'
}

curl -sf -b "$JAR" -c "$JAR" "${URL}install.aspx" -o "$PAGE"
postpage --data-urlencode "txtAdminUser=admin" --data-urlencode "txtAdminPass=$ADMINPASSWORD" --data-urlencode "hdnChangePwd=" -o "$PAGE.2"
mv "$PAGE.2" "$PAGE"
[ "$(field hdnLoggedIn)" = "1" ] || { echo "installdb: sign-in refused" >&2; exit 1; }
DATABASE="${LANVOVAN_DATABASE:-$(field txtSRSDBName)}"

ENCPWD=$(postpage -H "X-MicrosoftAjax: Delta=true" --data-urlencode "ScriptManager1=UpdatePanel1|btnConnect" \
  --data-urlencode "__ASYNCPOST=true" --data-urlencode "btnConnect=Test connection" --data-urlencode "txtServerName=$SERVER" \
  --data-urlencode "auth=radSQL" --data-urlencode "txtUsername=$LOGIN" --data-urlencode "txtPassword=$PASSWORD" \
  | sed 's/\\u0027/'"'"'/g' | grep -o "CmdConnectionTested('[^']*'" | sed "s/.*('//;s/'$//")
RESULT=$(service CheckSqlConnection "ServerName=$SERVER" "Username=$LOGIN" "Password=$ENCPWD" "IsWinNT=false")
echo "$RESULT" | cut -d: -f2
case "$RESULT" in true:*) ;; *) exit 1 ;; esac
CONNECTION="${RESULT##*:}"

STEP=0
while :; do
  ANSWER=$(service InstallDatabase "SqlConnectionString=$CONNECTION" "SqlServer=$SERVER" "DatabaseName=$DATABASE" \
    "SqlUsername=$APPLOGIN" "SqlPassword=$APPPASSWORD" "UseSameAccount=false" "DropDatabase=true" "SampleData=$SAMPLEDATA" "CurrentStep=$STEP")
  IFS=';' read -r CODE DONE CONNECTION MESSAGE <<< "$ANSWER"
  CONNECTION="${CONNECTION# }"
  echo "step $STEP:$MESSAGE"
  [ "$CODE" = "1" ] || exit 1
  [ "${DONE# }" = "7" ] && break
  STEP=$(( ${DONE# } + 1 ))
done

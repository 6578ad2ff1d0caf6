#!/bin/sh
# Hace los APK de prueba de LectorApk (una sola vez, en Debian; CI no lo ejecuta).
# Necesita: apt-get install aapt apksigner android-framework-res, y keytool de Java.
set -e
cd "$(dirname "$0")"
FR=/usr/share/android-framework-res/framework-res.apk
T=$(mktemp -d); trap 'rm -rf "$T"' EXIT
mkdir -p "$T/res/values"
echo '<resources><string name="app_name">Prueba</string></resources>' > "$T/res/values/strings.xml"
for k in a b; do
  [ -f clave-$k.p12 ] || keytool -genkeypair -keystore clave-$k.p12 -storetype PKCS12 -storepass prueba \
    -alias $k -keyalg RSA -keysize 2048 -validity 36500 -dname "CN=Prueba $(echo $k | tr a-z A-Z)"
done
# hacer NOMBRE CODIGO VERSION ATRIBUTOS_DE_APPLICATION
hacer() {
  cat > "$T/AndroidManifest.xml" <<M
<manifest xmlns:android="http://schemas.android.com/apk/res/android" package="com.ejemplo.prueba">
  <uses-sdk android:minSdkVersion="21" android:targetSdkVersion="29"/>
  <application android:label="@string/app_name" $4/>
</manifest>
M
  aapt package -f -M "$T/AndroidManifest.xml" -S "$T/res" -I $FR --version-code $2 --version-name $3 -F $1.apk
}
# firmar NOMBRE CLAVE OPCIONES_DE_APKSIGNER
firmar() { apksigner sign --ks clave-$2.p12 --ks-pass pass:prueba $3 $1.apk; rm -f $1.apk.idsig; }
hacer sinfirma 10 1.0
hacer firmado-a 10 1.0;  firmar firmado-a a "--v3-signing-enabled false"
hacer firmado-b 10 1.0;  firmar firmado-b b "--v3-signing-enabled false"
hacer mayor 20 2.0;      firmar mayor a ""
hacer menor 5 0.5;       firmar menor a "--v3-signing-enabled false"
hacer solo-v2 10 1.0;    firmar solo-v2 a "--v1-signing-enabled false --v3-signing-enabled false"
hacer solo-v1 10 1.0;    firmar solo-v1 a "--v2-signing-enabled false --v3-signing-enabled false"
hacer de-prueba 10 1.0 'android:testOnly="true"'; firmar de-prueba a "--v3-signing-enabled false"
hacer dividido 10 1.0 'android:isSplitRequired="true"'
echo "Esto no es un APK." > no-es-apk.apk

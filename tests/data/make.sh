#!/bin/sh
# Makes the test shapefiles from the CSV files beside it with Debian's ogr2ogr (gdal-bin):
# a flat file and a Z file (with M for points and lines) of each, a Z multipoint file with M
# and a multipatch file.
cd "$(dirname "$0")"
for f in polygons lines points; do
    ogr2ogr -f "ESRI Shapefile" $f.shp $f.csv -oo GEOM_POSSIBLE_NAMES=WKT -oo KEEP_GEOM_COLUMNS=NO -dim XY
    ogr2ogr -f "ESRI Shapefile" ${f}z.shp $f.csv -oo GEOM_POSSIBLE_NAMES=WKT -oo KEEP_GEOM_COLUMNS=NO
done
ogr2ogr -f "ESRI Shapefile" multipoints.shp multipoints.csv -oo GEOM_POSSIBLE_NAMES=WKT -oo KEEP_GEOM_COLUMNS=NO
ogr2ogr -f "ESRI Shapefile" solids.shp solids.csv -oo GEOM_POSSIBLE_NAMES=WKT -oo KEEP_GEOM_COLUMNS=NO -lco SHPT=MULTIPATCH

<?xml version="1.0" encoding="UTF-8"?>
<ogr:FeatureCollection xmlns:ogr="http://ogr.maptools.org/" xmlns:gml="http://www.opengis.net/gml">
  <gml:featureMember>
    <ogr:parcela>
      <ogr:geometryProperty><gml:Polygon srsName="EPSG:25830"><gml:outerBoundaryIs><gml:LinearRing><gml:coordinates>440000,4474000 440000,4474100 440100,4474100 440100,4474000 440000,4474000</gml:coordinates></gml:LinearRing></gml:outerBoundaryIs></gml:Polygon></ogr:geometryProperty>
      <ogr:REFCAT>0001001VK4740S</ogr:REFCAT>
      <ogr:USO>Residencial</ogr:USO>
    </ogr:parcela>
  </gml:featureMember>
  <gml:featureMember>
    <ogr:parcela>
      <ogr:geometryProperty><gml:Polygon srsName="EPSG:25830"><gml:outerBoundaryIs><gml:LinearRing><gml:coordinates>440100,4474000 440100,4474100 440250,4474100 440250,4474000 440100,4474000</gml:coordinates></gml:LinearRing></gml:outerBoundaryIs></gml:Polygon></ogr:geometryProperty>
      <ogr:REFCAT>0001002VK4740S</ogr:REFCAT>
      <ogr:USO>Agrario</ogr:USO>
    </ogr:parcela>
  </gml:featureMember>
  <gml:featureMember>
    <ogr:camino>
      <ogr:geometryProperty><gml:LineString srsName="EPSG:25830"><gml:coordinates>440000,4473990 440250,4473990</gml:coordinates></gml:LineString></ogr:geometryProperty>
      <ogr:NOMBRE>Camino del Molino</ogr:NOMBRE>
    </ogr:camino>
  </gml:featureMember>
  <gml:featureMember>
    <ogr:rotulo>
      <ogr:geometryProperty><gml:Point srsName="EPSG:25830"><gml:coordinates>440050,4474050</gml:coordinates></gml:Point></ogr:geometryProperty>
      <ogr:TEXT>Manzana 1</ogr:TEXT>
    </ogr:rotulo>
  </gml:featureMember>
</ogr:FeatureCollection>
